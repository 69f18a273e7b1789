' Keeps a tournament's rounds and per-round standing rows together and generates new rounds from
' them. Each Shared builder loads a round record and seats pairs at tables as two ArrayLists of
' pair numbers, left and right. It then saves one Sfida per table and one ClassificaPosizione per
' pair, stores the seat lists on the round with Update, and adds the round to the instance it
' returns. Later rounds are seeded from GetCoppiePunti, which ranks pairs by summed points, then
' summed result, then pair number, so the scores saved for earlier rounds drive the next seating.
' A right-hand seat of "-1" marks a bye, saved as a concluded 500 to 0 match that credits the
' seated pair with one game, one table win and 14 points; the UCT functions draw random
' partnerships and tables while avoiding repeats found in stored data.
Imports System.Collections.ObjectModel
Imports CalmeTec

Public Class TorneoClassifica

#Region " Properties "

    ''' <summary>
    ''' Filter value for every load in Refresh and GetItem; the Shared builders set it on the
    ''' instance they return.
    ''' </summary>
    Dim m_TorneoID As Integer = 0

    ''' <summary>
    ''' Both collections start empty so the builders can Add or Insert into a fresh instance;
    ''' Refresh and GetItem replace them with loaded ones.
    ''' </summary>
    Dim m_turni As New Collection(Of Turno)
    Dim m_classificaposizioni As New Collection(Of ClassificaPosizione)

    Property TorneoID() As Integer
        Get
            Return m_TorneoID
        End Get
        Set(ByVal Value As Integer)
            m_TorneoID = Value

        End Set
    End Property

    ''' <summary>
    ''' Setting Turni or ClassificaPosizioni swaps the whole collection, and the builders then Add
    ''' or Insert into whatever collection is set.
    ''' </summary>
    Property Turni() As Collection(Of Turno)
        Get
            Return m_turni
        End Get
        Set(Value As Collection(Of Turno))
            m_turni = Value
        End Set
    End Property

    Property ClassificaPosizioni() As Collection(Of ClassificaPosizione)
        Get
            Return m_classificaposizioni
        End Get
        Set(ByVal Value As Collection(Of ClassificaPosizione))
            m_classificaposizioni = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Reloads both collections for m_TorneoID, rounds ordered by TurnoID and standing rows by
    ''' round then pair, discarding anything added in memory since the last load.
    ''' </summary>
    Public Sub Refresh()
        m_turni = Turno.GetItems("TorneoID=" & m_TorneoID, "TurnoID ASC")
        m_classificaposizioni = ClassificaPosizione.GetItems("TorneoID=" & m_TorneoID, "Turno ASC, CoppiaID ASC")
    End Sub

    ''' <summary>
    ''' Returns a new instance loaded the same way as Refresh.
    ''' </summary>
    Public Shared Function GetItem(ByVal TorneoID As Integer) As TorneoClassifica
        Dim result As New TorneoClassifica
        result = New TorneoClassifica
        result.m_TorneoID = TorneoID

        result.m_turni = Turno.GetItems("TorneoID=" & result.m_TorneoID, "TurnoID ASC")
        result.m_classificaposizioni = ClassificaPosizione.GetItems("TorneoID=" & result.m_TorneoID, "Turno ASC, CoppiaID ASC")
        If result.m_classificaposizioni.Count = 0 Then

        End If
        Return result
    End Function

    ''' <summary>
    ''' Definisci il primo turno (classifica e sfide)
    ''' </summary>
    ''' <param name="TorneoID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DefinisciPrimoTurno(ByVal TorneoID As Integer) As TorneoClassifica
        ' Only the rows and the round built here go into the returned instance; nothing is loaded
        ' into it first.
        Dim result As New TorneoClassifica
        result.TorneoID = TorneoID

        ' Pairs are loaded in CoppiaNumerazione order and seated by that number's parity, so pairs
        ' 1 and 2 share table 1, 3 and 4 table 2, and so on, which lines up only when numbers run
        ' 1, 2, 3 without gaps.
        Dim rifNumerazione As String = "CoppiaNumerazione" ' ordinamento per Nome -CoppiaNumerazione
        Dim rifCoppiaNumerazione As String = "torneoID=" & TorneoID
        'CaricoCoppie 
        Dim Coppie As New Collection(Of Coppia)
        Coppie = Coppia.GetItems(rifCoppiaNumerazione, rifNumerazione)
        ' True when the pair count is odd: Mod 2 = 0 is evaluated first and its result is then
        ' compared with False.
        Dim NumCoppieDispari As Boolean = Coppie.Count Mod 2 = 0 = False
        ' Used only as the initial capacity of the two seat lists, so its rounding does not limit
        ' how many tables are built.
        Dim NumCalcoloSfide As Integer = Coppie.Count / 2
        Dim coppieSXTavolo As New ArrayList(NumCalcoloSfide)
        Dim coppieDXTavolo As New ArrayList(NumCalcoloSfide)

        ' Round 1 is fetched by number and tournament; its match collection is then replaced, so
        ' matches already held on the loaded object are not carried over.
        Dim PrimoTurno As Turno = Turno.GetItem(1, TorneoID)

        PrimoTurno.Sfide = New Collection(Of Sfida)

        Dim IncontriNumero As Integer = 0
        ' Each pair gets a zero-score standing row for round 1 and group 0; CoppiaID stores the
        ' pair's number, which is the value the standings queries below group and join on.
        For i As Integer = 0 To Coppie.Count - 1
            Dim ClassificaPosizione As New ClassificaPosizione
            ClassificaPosizione.TorneoID = TorneoID
            ClassificaPosizione.Punteggio = 0
            ClassificaPosizione.Risultato = 0
            ClassificaPosizione.TurnoID = 1
            ClassificaPosizione.Girone = 0
            ClassificaPosizione.CoppiaID = Coppie(i).CoppiaNumerazione

            ' Preparo e assegno le sfide
            If Coppie(i).CoppiaNumerazione Mod 2 = 0 Then 'dx Tavolo
                ' An even-numbered pair closes a table: its number goes to the right list and a
                ' match is created against the left-hand pair at the same index, added on the
                ' previous iteration.
                coppieDXTavolo.Add(Coppie(i).CoppiaNumerazione.ToString)
' Also reached by GoTo from the left branch when the last pair of an odd count gets a bye, with
' "-1" already placed in the right list at the current index.
Assegna:
                Dim SfidaNuova As New Sfida ' definisco un oggetto sfida
                SfidaNuova.TorneoID = TorneoID ' associo il numero del torneo
                SfidaNuova.Turno = 1       ' associo il numero del turno
                SfidaNuova.SfidaData = PrimoTurno.TurnoData
                ' Seat lists hold strings, so these assignments and the "-1" test rely on implicit
                ' conversion between text and number.
                SfidaNuova.Coppia1Numero = coppieSXTavolo(IncontriNumero) ' associo il numero della coppia
                SfidaNuova.Coppia2Numero = coppieDXTavolo(IncontriNumero) ' associo il numero della coppia
                SfidaNuova.Stato = Sfida.SfidaStato.Creata
                ' A bye is stored as a finished 500 to 0 win for the left pair, so it never waits
                ' for a result.
                If coppieDXTavolo(IncontriNumero) = "-1" Then
                    SfidaNuova.Coppia1Risultato = 500
                    SfidaNuova.Coppia2Risultato = 0
                    SfidaNuova.Stato = Sfida.SfidaStato.Conclusa
                End If
                ' The counter advances before numbering, so the first table and match are 1 and
                ' IncontriNumero also becomes the index of the next table's seats.
                IncontriNumero += 1
                SfidaNuova.SfidaNumero = IncontriNumero          ' associo il numero della sfida
                SfidaNuova.TavoloNumero = IncontriNumero         ' associo il numero del tavolo
                SfidaNuova.SfidaID = SfidaNuova.AddNew()           ' Salvo la sfida e assegno il contatore
                PrimoTurno.Sfide.Add(SfidaNuova)            ' Aggiungo la collection delle sfide
                ' After a bye the loop ends; the bye pair's row was already saved in the left
                ' branch, so skipping the two lines below keeps it from being saved twice, and
                ' with numbers 1 to n the bye pair is the last one.
                If SfidaNuova.Coppia2Numero = -1 Then
                    Exit For
                End If
                ' The even pair's standing row is saved only after its match.
                ClassificaPosizione.AddNew()
                result.ClassificaPosizioni.Add(ClassificaPosizione)
            Else 'Sx Tavolo
                coppieSXTavolo.Add(Coppie(i).CoppiaNumerazione.ToString)
                ' The last pair of an odd count has no partner, so it gets a "-1" opponent and its
                ' row is saved with the bye already counted; with 5 pairs, tables 1 and 2 seat 1–2
                ' and 3–4, then pair 5 jumps to Assegna and table 3 becomes 5 against -1.
                If NumCoppieDispari And Coppie(i).CoppiaNumerazione = Coppie.Count Then
                    coppieDXTavolo.Add("-1")
                    ClassificaPosizione.PartiteVinteTav = 1
                    ClassificaPosizione.Punteggio = 14
                    ClassificaPosizione.PartiteGiocate = 1
                    ClassificaPosizione.AddNew()
                    result.ClassificaPosizioni.Add(ClassificaPosizione)
                    GoTo Assegna
                End If
                ' Left-hand pairs without a bye save their row at once; their match is created
                ' when the next, even pair arrives.
                ClassificaPosizione.AddNew()
                result.ClassificaPosizioni.Add(ClassificaPosizione)
            End If
        Next i
        'Assegno le coppie per tavolo e le Assegno al turno, quindi salvo il turno
        PrimoTurno.coppieSXTavolo = coppieSXTavolo
        ' The seat lists are stored on the round so later rounds can read the previous seating,
        ' and Update saves the round before it is added to the result.
        PrimoTurno.coppieDXTavolo = coppieDXTavolo
        PrimoTurno.Update()
        result.Turni.Add(PrimoTurno)

        Return result
    End Function
    ''' <summary>
    ''' Fills the newest stored round by overall standings, rank 1 against rank 2, 3 against 4 and
    ''' so on, adding the new rows and the round to the instance passed in, which is also returned.
    ''' </summary>
    Public Shared Function DefinisciTurnoDaneseNoNCG(ByVal _TorneoClassifica As TorneoClassifica) As TorneoClassifica
        Dim Torneo As Torneo = Torneo.GetItem(_TorneoClassifica.TorneoID)
        Dim rifOrderby As String = "TurnoID DESC"
        Dim rifCoppiaSelect As String = "TorneoID=" & _TorneoClassifica.TorneoID
        Dim Turni As New Collection(Of Turno)
        ' Rounds come newest first, so Item(0) is the round being filled and Item(1) the one
        ' before it; with fewer than two stored rounds Item(1) throws.
        Turni = Turno.GetItems(rifCoppiaSelect, rifOrderby)
        rifOrderby = "CoppiaNumerazione" ' ordinamento per Nome -CoppiaNumerazione
        rifCoppiaSelect = "torneoID=" & _TorneoClassifica.TorneoID
        Dim coppieelenco As New Collection(Of Coppia)
        coppieelenco = Coppia.GetItems(rifCoppiaSelect, rifOrderby)

        Dim TurnoNuovo As Turno = Turni.Item(0)
        Dim TurnoPrecedente As Turno = Turni.Item(1)
        ' Only a capacity hint; both lists are replaced by empty ones before use.
        Dim NumCalcoloSfide As Integer = TurnoPrecedente.coppieDXTavolo.Count - 1

        Dim coppieSXTavolo As New ArrayList(NumCalcoloSfide)
        Dim coppieDXTavolo As New ArrayList(NumCalcoloSfide)

        Dim CoppiePosizione As Collection(Of PosizionePunti)
        ' TurnoID 0 means no round filter, so this ranks every pair on every stored score;
        ' Posizione is 1 for the top row.
        CoppiePosizione = GetCoppiePunti(Torneo, 0)
        'ordino le coppie per mettere tutti i primi in alto
        coppieSXTavolo = New ArrayList()
        coppieDXTavolo = New ArrayList()
        ' Each ranking row is placed by its Posizione, odd ranks left and even ranks right; rows
        ' arrive in rank order, so with 5 pairs ranked A to E the left list is A, C, E and the
        ' right list B, D.
        For i As Integer = 0 To CoppiePosizione.Count - 1
            For j As Integer = 1 To CoppiePosizione.Count
                If CoppiePosizione(i).Posizione = j Then
                    If j Mod 2 = 0 Then
                        coppieDXTavolo.Add(CoppiePosizione(i).CoppiaNumero.ToString)
                    Else
                        coppieSXTavolo.Add(CoppiePosizione(i).CoppiaNumero.ToString)
                    End If
                End If
            Next
        Next
        ' An odd count leaves one more left seat than right; "-1" pads the right list so the
        ' last-ranked pair (E above) gets a bye at the last table.
        If coppieDXTavolo.Count < coppieSXTavolo.Count Then
            coppieDXTavolo.Add("-1")
        End If
        ' Preparo e assegno le classifiche vuote
        For i As Integer = 0 To coppieelenco.Count - 1
            Dim ClassificaPosizione As New ClassificaPosizione
            ClassificaPosizione.TorneoID = _TorneoClassifica.TorneoID
            ClassificaPosizione.Punteggio = 0
            ClassificaPosizione.Risultato = 0
            ClassificaPosizione.TurnoID = TurnoNuovo.TurnoID
            ClassificaPosizione.CoppiaID = i + 1
            ' Scans every table for one where this pair sits left against "-1"; if found, the row
            ' records the bye as one game, one table win and 14 points.
            For K As Integer = 0 To coppieDXTavolo.Count - 1
                If CInt(coppieSXTavolo(K)) = i + 1 And CInt(coppieDXTavolo(K)) = -1 Then
                    ClassificaPosizione.PartiteGiocate = 1
                    ClassificaPosizione.Punteggio = 14
                    ClassificaPosizione.PartiteVinteTav = 1
                End If
            Next
            ClassificaPosizione.AddNew()
            ' Each row is inserted just before the current last element of the passed collection,
            ' so that collection must already hold at least one row.
            _TorneoClassifica.ClassificaPosizioni.Insert(_TorneoClassifica.ClassificaPosizioni.Count - 1, ClassificaPosizione)
        Next i
        ' carico le sfide
        TurnoNuovo.Sfide = New Collection(Of Sfida)
        ' Table and match numbers are the 1-based index into the seat lists, so table 1 holds the
        ' top two ranks.
        For index As Integer = 0 To coppieDXTavolo.Count - 1
            Dim SfidaNuova As New Sfida ' definisco un oggetto sfida
            SfidaNuova.TorneoID = _TorneoClassifica.TorneoID ' associo il numero del torneo
            SfidaNuova.Turno = TurnoNuovo.TurnoID       ' associo il numero del turno
            SfidaNuova.SfidaNumero = index + 1          ' associo il numero della sfida
            SfidaNuova.TavoloNumero = index + 1         ' associo il numero del tavolo
            SfidaNuova.Coppia1Numero = coppieSXTavolo(index) ' associo il numero della coppia
            SfidaNuova.Coppia2Numero = coppieDXTavolo(index) ' associo il numero della coppia
            SfidaNuova.SfidaData = TurnoNuovo.TurnoData
            ' Byes are saved as concluded 500 to 0 matches, in step with the 14 points given to
            ' that pair's row above.
            If coppieDXTavolo(index) = "-1" Then
                SfidaNuova.Coppia1Risultato = 500
                SfidaNuova.Coppia2Risultato = 0
                SfidaNuova.Stato = Sfida.SfidaStato.Conclusa
            End If
            SfidaNuova.SfidaID = SfidaNuova.AddNew()           ' Salvo la sfida e assegno il contatore
            TurnoNuovo.Sfide.Add(SfidaNuova)            ' Aggiungo la collection delle sfide
        Next
        'Assegno le coppie per tavolo e le Assegno al turno, quindi salvo il turno
        TurnoNuovo.coppieSXTavolo = coppieSXTavolo
        TurnoNuovo.coppieDXTavolo = coppieDXTavolo
        TurnoNuovo.Update()
        ' Inserting at Count appends, leaving the new round last.
        _TorneoClassifica.Turni.Insert(_TorneoClassifica.Turni.Count, TurnoNuovo)

        Return _TorneoClassifica
    End Function
    ''' <summary>
    ''' Definisci il prossimo turno (classifica e sfide) NON USATA
    ''' </summary>
    ''' <param name="_TorneoClassifica"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DefinisciProssimoTurno(ByVal _TorneoClassifica As TorneoClassifica, Optional ByVal NuovoNCG As Boolean = False) As TorneoClassifica
        ' Dispatches on the type of the newest stored round: MITCHELL rotates the previous
        ' seating, DANESE regroups pairs by standings, and for any other type only an empty match
        ' list and empty seat lists are saved on the round.
        Dim Torneo As Torneo = Torneo.GetItem(_TorneoClassifica.TorneoID)  'recupero il torneo dalla classifica
        Dim rifOrderby As String = "TurnoID DESC"
        Dim rifCoppiaSelect As String = "TorneoID=" & _TorneoClassifica.TorneoID
        Dim Turni As New Collection(Of Turno)
        Turni = Turno.GetItems(rifCoppiaSelect, rifOrderby)
        rifOrderby = "CoppiaNumerazione" ' ordinamento per Nome -CoppiaNumerazione
        rifCoppiaSelect = "torneoID=" & _TorneoClassifica.TorneoID
        Dim coppieelenco As New Collection(Of Coppia)
        coppieelenco = Coppia.GetItems(rifCoppiaSelect, rifOrderby)
        ' As in DefinisciTurnoDaneseNoNCG, the newest round is the one filled and the second
        ' newest supplies the previous seating and type.
        Dim TurnoNuovo As Turno = Turni.Item(0)
        Dim TurnoPrecedente As Turno = Turni.Item(1)
        Dim AnnoCoppiaDispari As Boolean = False
        Dim gironiDispari As Boolean = False


        ' Count / 2 is floating-point division rounded half to even when stored as Integer, so 8
        ' pairs give 4, 7 give 4 and 5 give 2; it sets the table count only when MITCHELL builds
        ' fresh seat lists.
        Dim IncontriNumero As Integer = coppieelenco.Count / 2 ' Definisco i parametri di calcolo del nuovo turno
        Dim coppieSXTavolo As New ArrayList(IncontriNumero)
        Dim coppieDXTavolo As New ArrayList(IncontriNumero)

        TurnoNuovo.Sfide = New Collection(Of Sfida)

        If TurnoNuovo.TurnoTipo = Turno.Tipo.MITCHELL Then
            ' assegno il posto dei giocatori al tavolo
            If TurnoPrecedente.coppieSXTavolo.Count > 0 Then
                ' Reuses the previous round's left seats when it stored any; otherwise left seats
                ' are 1 to IncontriNumero, so 8 pairs give 1, 2, 3, 4.
                coppieSXTavolo = TurnoPrecedente.coppieSXTavolo
            Else
                For SXpair As Integer = 0 To IncontriNumero - 1
                    coppieSXTavolo.Add(SXpair + 1)
                Next
            End If
            ' Assegno gli avversari 
            If TurnoPrecedente.coppieDXTavolo.Count > 0 Then
                coppieDXTavolo = TurnoPrecedente.coppieDXTavolo
            Else
                ' Fresh right seats start at 2 and run to IncontriNumero + 1, so 8 pairs give 2,
                ' 3, 4, 5.
                For DXpair As Integer = 0 To IncontriNumero - 1
                    coppieDXTavolo.Add(DXpair + 2)
                Next
            End If

            ' ruoto di una posizione e metto in prima posizione l'ultimo
            Dim app As String
            ' Moves the last right-hand pair to table 1 and shifts the others down one table while
            ' left pairs stay put: right 2, 4, 6, 8 becomes 8, 2, 4, 6.
            app = coppieDXTavolo(coppieDXTavolo.Count - 1)
            coppieDXTavolo.RemoveAt(coppieDXTavolo.Count - 1)
            coppieDXTavolo.Insert(0, app)

            ' Preparo e assegno le classifiche vuote
            For i As Integer = 0 To coppieelenco.Count - 1
                Dim ClassificaPosizione As New ClassificaPosizione
                ClassificaPosizione.TorneoID = _TorneoClassifica.TorneoID
                ClassificaPosizione.Punteggio = 0
                ClassificaPosizione.Risultato = 0
                ClassificaPosizione.TurnoID = TurnoNuovo.TurnoID
                ClassificaPosizione.CoppiaID = i + 1
                ' Preparo e assegno le sfide
                For K As Integer = 0 To coppieDXTavolo.Count - 1
                    ' CInt accepts both the strings held in stored lists and the integers added
                    ' above.
                    If CInt(coppieSXTavolo(K)) = i + 1 Then
                        Dim SfidaNuova As New Sfida ' definisco un oggetto sfida
                        SfidaNuova.TorneoID = _TorneoClassifica.TorneoID ' associo il numero del torneo
                        SfidaNuova.Turno = TurnoNuovo.TurnoID       ' associo il numero del turno
                        ' Table and match number come from the seat index, so they follow the
                        ' rotated seating rather than the pair number.
                        SfidaNuova.SfidaNumero = K + 1          ' associo il numero della sfida
                        SfidaNuova.TavoloNumero = K + 1         ' associo il numero del tavolo
                        SfidaNuova.Coppia1Numero = coppieSXTavolo(K) ' associo il numero della coppia
                        SfidaNuova.Coppia2Numero = coppieDXTavolo(K) ' associo il numero della coppia
                        SfidaNuova.SfidaData = TurnoNuovo.TurnoData
                        SfidaNuova.Girone = 0
                        SfidaNuova.Stato = Sfida.SfidaStato.Creata
                        ' A "-1" opponent turns the match into a concluded bye and credits this
                        ' pair's row with one game, one table win and 14 points.
                        If CInt(coppieDXTavolo(K)) = -1 Then
                            ClassificaPosizione.PartiteGiocate = 1
                            ClassificaPosizione.PartiteVinteTav = 1
                            ClassificaPosizione.Punteggio = 14
                            SfidaNuova.Coppia1Risultato = 500
                            SfidaNuova.Coppia2Risultato = 0
                            SfidaNuova.Stato = Sfida.SfidaStato.Conclusa

                        End If
                        SfidaNuova.SfidaID = SfidaNuova.AddNew()           ' Salvo la sfida e assegno il contatore
                        TurnoNuovo.Sfide.Add(SfidaNuova)            ' Aggiungo la collection delle sfide
                    End If
                Next
                ClassificaPosizione.AddNew()
                ' Same insertion before the last element as in DefinisciTurnoDaneseNoNCG, so the
                ' passed collection must not be empty.
                _TorneoClassifica.ClassificaPosizioni.Insert(_TorneoClassifica.ClassificaPosizioni.Count - 1, ClassificaPosizione)
            Next i
        ElseIf TurnoNuovo.TurnoTipo = Turno.Tipo.DANESE Then
            'definizione del numeroGironi
            Dim GironiNumero As Integer
            Dim numSfidaXgirone As Integer
            'caso giocatori pari
            GironiNumero = RoundEccesso(coppieelenco.Count / Torneo.NCG)
            ' GironiNumero above is NCG pairs per group rounded up: 10 pairs with NCG 4 give 3
            ' groups, and since 10 Mod 4 is 2 gironiDispari marks uneven groups, which gives a bye
            ' to the last pair handled by each builder call.
            If coppieelenco.Count Mod Torneo.NCG = 0 = False Then
                gironiDispari = True
            End If
            ' An odd NCG, or NCG 2, sets AnnoCoppiaDispari so a bye follows every NCG-th pair; the
            ' count computed here is only a capacity, as IncontriNumero is reset to 0 below.
            If (Torneo.NCG Mod 2 = 0 = False) Or Torneo.NCG = 2 Then
                IncontriNumero = CInt(coppieelenco.Count / 2) + CInt(GironiNumero / 2)
                AnnoCoppiaDispari = True
            End If


            ' Fresh lists shared by every group below; gironiSfide holds the group of each table
            ' in the same order as the left seats.
            coppieSXTavolo = New ArrayList(IncontriNumero)
            coppieDXTavolo = New ArrayList(IncontriNumero)
            Dim gironiSfide As New ArrayList(IncontriNumero)

            ' These counters run across all groups: IncontriNumero is the next table index and
            ' Posizione the running seat count whose parity picks left or right.
            IncontriNumero = 0
            ' incrementoarray holds the last group whose per-group match numbering was started.
            Dim incrementoarray As Integer = 0
            numSfidaXgirone = 0
            Dim Posizione As Integer = 0
            'caso giocatori pari
            If TurnoPrecedente.TurnoTipo = Turno.Tipo.DANESE And NuovoNCG = False Then
                ' When the previous round was also DANESE and the grouping is kept, each group is
                ' ranked separately on scores up to the previous round, taking only pairs that
                ' played in that group then, and table numbers continue from one group to the
                ' next.
                For CurrGirone As Integer = 1 To GironiNumero
                    Dim CoppiePosizione As Collection(Of PosizionePunti)
                    CoppiePosizione = GetCoppiePunti(Torneo, TurnoPrecedente.TurnoID, CurrGirone)
                    incrementoarray = 0
                    CostruisciSfideClassificaDanesi(CoppiePosizione, _TorneoClassifica, TurnoNuovo, Torneo, GironiNumero, numSfidaXgirone, IncontriNumero, gironiDispari, AnnoCoppiaDispari, Posizione, gironiSfide, coppieSXTavolo, coppieDXTavolo, incrementoarray, False)
                Next
            Else
                Dim CoppiePosizione As Collection(Of PosizionePunti)
                ' Otherwise all pairs are ranked together on every stored score, and primo = True
                ' cuts that ranking into consecutive groups of NCG.
                CoppiePosizione = GetCoppiePunti(Torneo)
                CostruisciSfideClassificaDanesi(CoppiePosizione, _TorneoClassifica, TurnoNuovo, Torneo, GironiNumero, numSfidaXgirone, IncontriNumero, gironiDispari, AnnoCoppiaDispari, Posizione, gironiSfide, coppieSXTavolo, coppieDXTavolo, incrementoarray, True)
            End If
        End If
        'Assegno le coppie per tavolo e le Assegno al turno, quindi salvo il turno
        TurnoNuovo.coppieSXTavolo = coppieSXTavolo
        TurnoNuovo.coppieDXTavolo = coppieDXTavolo

        ' Update stores the seating built by whichever branch ran.
        TurnoNuovo.Update()
        _TorneoClassifica.Turni.Insert(_TorneoClassifica.Turni.Count, TurnoNuovo)

        Return _TorneoClassifica
    End Function
    ''' <summary>
    ''' classifica e sfide
    ''' Raggruppa i valori in classifica
    ''' </summary>
    ''' <param name="CoppiePosizione">collection delle PosizionePunti</param>
    ''' <param name="_TorneoClassifica">Torneo Classifica - Sfida</param>
    ''' <param name="TurnoNuovo">Turno - Sfida</param>
    ''' <param name="TorneoObj">Torneo - Sfida</param>
    ''' <param name="GironiNumero">Numero di Gironi - Sfida</param>
    ''' <param name="numSfidaXgirone">numero sfide all'interno del girone - Sfida</param>
    ''' <param name="IncontriNumero">contatore della progressione delle sfide</param>
    ''' <param name="gironiDispari">indica se ho lo stesso numero di giocatori per ogni girone</param>
    ''' <param name="coppieDispari_NCG">indica che ho un numero dispari di coppie a livello di girone</param>
    ''' <param name="incrementonumgirone">valore variabile che permette di incrementare il numSfidaXgirone una sola volta al cambio di livello</param>
    ''' <param name="gironiSfide">array contenente il girone di ogni sfida</param>
    ''' <param name="coppieSXTavolo">array contenente le coppie da piazzare al tavolo porzione Avversari </param>
    ''' <param name="coppieDXTavolo">array contenente le coppie da piazzare al tavolo porzione Avversari </param>
    ''' <param name="posizione">indice che serve ad assegnare la posizione della classifica</param>
    ''' <param name="primo">indica se è il primo turno</param>
    ''' <remarks></remarks>
    Private Shared Sub CostruisciSfideClassificaDanesi(ByVal CoppiePosizione As Collection(Of PosizionePunti), ByVal _TorneoClassifica As TorneoClassifica, ByVal TurnoNuovo As Turno, ByVal TorneoObj As Torneo, ByVal GironiNumero As Integer, ByVal numSfidaXgirone As Integer, ByRef IncontriNumero As Integer, ByRef gironiDispari As Boolean, ByRef coppieDispari_NCG As Boolean, ByRef incrementonumgirone As Integer, ByRef gironiSfide As ArrayList, ByRef coppieSXTavolo As ArrayList, ByRef coppieDXTavolo As ArrayList, ByRef posizione As Integer, Optional ByVal primo As Boolean = False)
        ' Walks the ranking in order, alternating pairs into left and right seats by the running
        ' posizione; each right-hand pair closes the table opened by the left pair at the same
        ' index. Calls append to the shared lists and ByRef counters, so successive groups produce
        ' one continuous set of tables.
        For i As Integer = 0 To CoppiePosizione.Count - 1
            posizione += 1
            Dim ClassificaPosizione As New ClassificaPosizione
            ClassificaPosizione.TorneoID = _TorneoClassifica.TorneoID
            ClassificaPosizione.Punteggio = 0
            ClassificaPosizione.Risultato = 0
            ClassificaPosizione.TurnoID = TurnoNuovo.TurnoID
            ClassificaPosizione.CoppiaID = CoppiePosizione(i).CoppiaNumero
            If primo Then
                Dim max As Integer = 0
                Dim min As Integer = 0
                ' On a first DANESE round the group is the block of NCG ranks holding this pair,
                ' i.e. (i + 1) / NCG rounded up: with NCG 4 the sixth pair (i = 5) fails at j2 = 4
                ' and matches at j2 = 8, so group 2.
                For j2 As Integer = TorneoObj.NCG To GironiNumero * TorneoObj.NCG Step TorneoObj.NCG
                    min += 1
                    If i + 1 > max And i + 1 <= j2 Then
                        ClassificaPosizione.Girone = min
                    End If
                    max = j2
                Next
            Else
                ' Otherwise the group comes from the standings row, which reports the highest
                ' group recorded for the pair in the rounds summed.
                ClassificaPosizione.Girone = CoppiePosizione(i).Girone
            End If

            ' Preparo e assegno le sfide
            If posizione Mod 2 = 0 Then 'dx Tavolo
                ' Even posizione means a right seat, completing the table at index IncontriNumero.
                coppieDXTavolo.Add(CoppiePosizione(i).CoppiaNumero.ToString)
' Also reached by GoTo from the left branch after a bye.
Assegna:
                Dim SfidaNuova As New Sfida ' definisco un oggetto sfida
                SfidaNuova.TorneoID = TorneoObj.TorneoID ' associo il numero del torneo
                SfidaNuova.Turno = TurnoNuovo.TurnoID       ' associo il numero del turno
                SfidaNuova.SfidaData = TurnoNuovo.TurnoData
                SfidaNuova.Coppia1Numero = coppieSXTavolo(IncontriNumero) ' associo il numero della coppia
                SfidaNuova.Coppia2Numero = coppieDXTavolo(IncontriNumero) ' associo il numero della coppia
                ' The table's group was stored when its left pair was seated.
                SfidaNuova.Girone = gironiSfide(IncontriNumero)
                'sfida finta 
                SfidaNuova.Stato = Sfida.SfidaStato.Creata
                If coppieDXTavolo(IncontriNumero) = "-1" Then
                    SfidaNuova.Coppia1Risultato = 500
                    SfidaNuova.Coppia2Risultato = 0
                    SfidaNuova.Stato = Sfida.SfidaStato.Conclusa
                End If
                ' IncontriNumero becomes the 1-based table number and the index of the next table.
                IncontriNumero += 1
                ' Group 0 keeps a global match number; otherwise numbering restarts at 1 whenever
                ' a group higher than incrementonumgirone appears, so tables 1–3 in group 1 and
                ' 4–5 in group 2 get match numbers 1, 2, 3 then 1, 2.
                If SfidaNuova.Girone = 0 Then
                    SfidaNuova.SfidaNumero = IncontriNumero          ' associo il numero della sfida
                Else
                    numSfidaXgirone += 1
                    If incrementonumgirone < SfidaNuova.Girone Then
                        numSfidaXgirone = 1
                        incrementonumgirone = SfidaNuova.Girone
                    End If
                    SfidaNuova.SfidaNumero = numSfidaXgirone
                End If
                ' The table number stays global across groups.
                SfidaNuova.TavoloNumero = IncontriNumero         ' associo il numero del tavolo
                SfidaNuova.SfidaID = SfidaNuova.AddNew()           ' Salvo la sfida e assegno il contatore
                TurnoNuovo.Sfide.Add(SfidaNuova)            ' Aggiungo la collection delle sfide
                ' After a bye jump the current row is the left pair's, already saved before the
                ' jump, so only a real opponent's row is saved here.
                If SfidaNuova.Coppia2Numero <> -1 Then
                    ClassificaPosizione.AddNew()
                    _TorneoClassifica.ClassificaPosizioni.Insert(_TorneoClassifica.ClassificaPosizioni.Count - 1, ClassificaPosizione)
                End If

            Else 'Sx Tavolo
                ' Left seat: the pair's group is recorded for the table it opens.
                coppieSXTavolo.Add(CoppiePosizione(i).CoppiaNumero.ToString)
                gironiSfide.Add(ClassificaPosizione.Girone.ToString)
                ' A left pair gets a bye when it is the last of this ranking in an uneven
                ' grouping, or when odd NCG is in force and it is every NCG-th pair; with NCG 3
                ' and 9 pairs in one call, A–B sit at table 1, C has a bye at table 2, D–E at
                ' table 3, F a bye at table 4.
                If (gironiDispari And (CoppiePosizione.Count = i + 1)) Or (coppieDispari_NCG And ((i + 1) Mod TorneoObj.NCG = 0)) Then
                    ' The extra increment counts the missing opponent, so the next pair again
                    ' takes a left seat.
                    posizione += 1
                    coppieDXTavolo.Add("-1")
                    ClassificaPosizione.PartiteVinteTav = 1
                    ClassificaPosizione.Punteggio = 14
                    ClassificaPosizione.PartiteGiocate = 1
                    ClassificaPosizione.AddNew()
                    _TorneoClassifica.ClassificaPosizioni.Insert(_TorneoClassifica.ClassificaPosizioni.Count - 1, ClassificaPosizione)
                    ' The jump reuses the match-building code; the row saved here is the one
                    ' skipped there by the "-1" test.
                    GoTo Assegna
                End If
                ClassificaPosizione.AddNew()
                _TorneoClassifica.ClassificaPosizioni.Insert(_TorneoClassifica.ClassificaPosizioni.Count - 1, ClassificaPosizione)
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Rounds up to the next whole number: 2.5 gives 3, 2 stays 2, and because Int floors, −2.5
    ''' gives −2.
    ''' </summary>
    Public Shared Function RoundEccesso(ByVal num As Decimal) As Integer
        Dim pp As Decimal
        pp = num - Int(num)
        If pp > 0 Then
            Return Int(num) + 1
        Else
            Return Int(num)
        End If
    End Function
    ' ritorna la collection con l'ordine dei punti fatti
    Public Shared Function GetCoppiePunti(ByVal _torneo As Torneo, Optional ByVal TurnoID As Integer = 0, Optional ByVal Girone As Integer = 0, Optional ByVal getPunti As Boolean = False, Optional ByVal getAvursa As Boolean = False) As Collection(Of PosizionePunti)
        ' Builds one query over the standing rows and turns its result into PosizionePunti items;
        ' by default values are summed per pair, getPunti reads single rows instead, and getAvursa
        ' picks which rounds count.
        Dim i As Integer = 0
        Dim query As String = ""
        Dim db As New MySQLConnection("")
        Dim ds As New DataSet()
        Dim result As New Collection(Of PosizionePunti)
        If getPunti = False Then
            query = "Select Coppiaid, SUM(Punteggio) as punti, SUM(Risultato) as result, max(turno) as turno, max(girone) as girone, SUM(PartiteGiocate) as giocate, " & _
                    " SUM(PartiteVinte) as vinte, SUM(PartiteVinteTav) as vinteTav, " & _
                    " SUM(PartitePareggiate) as pareggiate, " & _
                    " SUM(PartitePerse) as perse from TblTorneoClassificaPosizione where torneoid = " & _torneo.TorneoID.ToString & " "
            ' Without getAvursa, a positive TurnoID counts rounds up to and including it, and a
            ' positive Girone also keeps only pairs that were in that group in that very round;
            ' TurnoID 0 counts every round.
            If getAvursa = False Then
                If TurnoID > 0 Then
                    If Girone > 0 Then
                        query &= "AND coppiaid in (select coppiaid from TblTorneoClassificaPosizione where torneoid = " & _torneo.TorneoID.ToString & " and turno = " & TurnoID.ToString & " and girone = " & Girone.ToString & ") "
                    End If
                    query &= "AND turno <= " & TurnoID.ToString & " "
                End If
            Else
                ' With getAvursa and TurnoID 0, only the two rounds named on the tournament by
                ' Turno1ClassAvursa and Turno2ClassAvursa count; a positive TurnoID counts that
                ' round alone.
                If TurnoID = 0 Then
                    query &= "AND turno in(" & _torneo.Turno1ClassAvursa.ToString & "," & _torneo.Turno2ClassAvursa.ToString & ") "
                Else
                    If TurnoID > 0 Then
                        query &= "AND turno = " & TurnoID.ToString & " "
                    End If
                End If
            End If
        Else
            ' getPunti selects per-row values, narrowed to one round and, unless getAvursa is set,
            ' to one group.
            query = "Select Coppiaid, Punteggio as punti, Risultato as result, turno, girone, PartiteGiocate as giocate, " & _
                                   " PartiteVinte as vinte, PartiteVinteTav as vinteTav," & _
                                   " PartitePareggiate as pareggiate, " & _
                                   " PartitePerse as perse from TblTorneoClassificaPosizione where torneoid = " & _torneo.TorneoID.ToString & " "
            If TurnoID > 0 Then
                query &= "AND turno = " & TurnoID.ToString & " "
                If Girone > 0 And getAvursa = False Then
                    query &= "AND Girone = " & Girone.ToString & " "
                End If
            End If
        End If
        ' Ranking order is points, then result, both descending, with ties going to the lower pair
        ' number.
        query &= "group by coppiaid order by punti desc, result desc, Coppiaid asc "

        ' A failed query yields an empty collection instead of an exception, so callers see no
        ' pairs.
        Try
            ds = db.GetDS(query)
        Catch ex As Exception
            Return result
        End Try

        Dim tbl As DataRowCollection = ds.Tables(0).Rows
        If tbl.Count > 0 Then
            For i = 0 To tbl.Count - 1
                Dim row As PosizionePunti = New PosizionePunti()
                row.Punteggio = tbl.Item(i).Item("punti")
                row.Risultato = tbl.Item(i).Item("result")
                row.CoppiaNumero = tbl.Item(i).Item("coppiaid")
                row.Turno = tbl.Item(i).Item("turno")
                row.Girone = tbl.Item(i).Item("girone")
                row.PartiteGiocate = tbl.Item(i).Item("giocate")
                row.PartiteVinte = tbl.Item(i).Item("vinte")
                row.PartiteVinteTav = tbl.Item(i).Item("vinteTav")
                row.PartitePareggiate = tbl.Item(i).Item("pareggiate")
                row.PartitePerse = tbl.Item(i).Item("perse")
                ' Posizione is the row position 1, 2, 3 in that order, so equal scores still get
                ' distinct ranks.
                row.Posizione = i + 1
                result.Add(row)
            Next
        End If
        tbl = Nothing

        Return result
    End Function
    ''' <summary>
    ''' Same filters and ordering as GetCoppiePunti but returns the DataSet itself; with getAvursa
    ''' and TurnoID 0 it can name up to eight rounds, falling back to the tournament's two when none
    ''' is positive.
    ''' </summary>
    Public Shared Function GetDSCoppiePunti(ByVal _torneo As Torneo, Optional ByVal TurnoID As Integer = 0, Optional ByVal Girone As Integer = 0, Optional ByVal getPunti As Boolean = False, Optional ByVal getAvursa As Boolean = False, Optional ByVal Turno1Avursa As Integer = 0, Optional ByVal Turno2Avursa As Integer = 0, Optional ByVal Turno3Avursa As Integer = 0, Optional ByVal Turno4Avursa As Integer = 0, Optional ByVal Turno5Avursa As Integer = 0, Optional ByVal Turno6Avursa As Integer = 0, Optional ByVal Turno7Avursa As Integer = 0, Optional ByVal Turno8Avursa As Integer = 0) As DataSet
        Dim i As Integer = 0
        Dim query As String = ""
        Dim db As New MySQLConnection("")
        Dim ds As New DataSet()
        Dim result As New Collection(Of PosizionePunti)
        If getPunti = False Then
            query = "Select Coppiaid, SUM(Punteggio) as punti, SUM(Risultato) as result, max(turno) as turno, max(girone) as girone, SUM(PartiteGiocate) as giocate, " & _
                    " SUM(PartiteVinte) as vinte, SUM(PartiteVinteTav) as vinteTav, " & _
                    " SUM(PartitePareggiate) as pareggiate, " & _
                    " SUM(PartitePerse) as perse from TblTorneoClassificaPosizione where torneoid = " & _torneo.TorneoID.ToString & " "
            If getAvursa = False Then
                If TurnoID > 0 Then
                    If Girone > 0 Then
                        query &= "AND coppiaid in (select coppiaid from TblTorneoClassificaPosizione where torneoid = " & _torneo.TorneoID.ToString & " and turno = " & TurnoID.ToString & " and girone = " & Girone.ToString & ") "
                    End If
                    query &= "AND turno <= " & TurnoID.ToString & " "
                End If
            Else
                ' IL PUNTATO AVURSA 
                If TurnoID = 0 Then
                    Dim turni As String = ""
                    ' Each positive round number is appended with a trailing comma: Turno1Avursa 3
                    ' and Turno3Avursa 5 give "3,5,", which the Substring below trims to "3,5".
                    If Turno1Avursa > 0 Then : turni = Turno1Avursa & ","
                    End If
                    If Turno2Avursa > 0 Then : turni = turni & Turno2Avursa & ","
                    End If
                    If Turno3Avursa > 0 Then : turni = turni & Turno3Avursa & ","
                    End If
                    If Turno4Avursa > 0 Then : turni = turni & Turno4Avursa & ","
                    End If
                    If Turno5Avursa > 0 Then : turni = turni & Turno5Avursa & ","
                    End If
                    If Turno6Avursa > 0 Then : turni = turni & Turno6Avursa & ","
                    End If
                    If Turno7Avursa > 0 Then : turni = turni & Turno7Avursa & ","
                    End If
                    If Turno8Avursa > 0 Then : turni = turni & Turno8Avursa & ","
                    End If
                    If turni.Trim <> "" Then
                        turni = " AND Turno in(" & turni.Substring(0, turni.Length - 1) & ") "
                        query &= turni
                    Else

                        query &= "AND turno in(" & _torneo.Turno1ClassAvursa.ToString & "," & _torneo.Turno2ClassAvursa.ToString & ") "
                    End If
                Else
                    If TurnoID > 0 Then
                        query &= "AND turno = " & TurnoID.ToString & " "
                    End If
                End If
            End If
        Else
            query = "Select Coppiaid, Punteggio as punti, Risultato as result, turno, girone, PartiteGiocate as giocate, " & _
                                   " PartiteVinte as vinte, PartiteVinteTav as vinteTav," & _
                                   " PartitePareggiate as pareggiate, " & _
                                   " PartitePerse as perse from TblTorneoClassificaPosizione where torneoid = " & _torneo.TorneoID.ToString & " "
            If TurnoID > 0 Then
                query &= "AND turno = " & TurnoID.ToString & " "
                If Girone > 0 And getAvursa = False Then
                    query &= "AND Girone = " & Girone.ToString & " "
                End If
            End If
        End If
        query &= "group by coppiaid order by punti desc, result desc, Coppiaid asc "

        Try
            ds = db.GetDS(query)
        Catch ex As Exception
            ' On failure the empty DataSet created above is returned.
            Return ds
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Returns one row per table and round with the table number, round, and the two participant
    ''' IDs of each side: N and S for the pair in Coppia1, E and O for the pair in Coppia2.
    ''' </summary>
    Public Shared Function GetDTSfidePartecipanti(ByVal PTorneoID As Integer) As DataTable
        Dim i As Integer = 0
        Dim query As String = ""
        Dim db As New MySQLConnection("")
        Dim ds As New DataSet()
        Dim result As New DataTable
        query = "select T1.TavoloNumero,T1.TorneoID ,T1.Partecipante1ID N, T1.Partecipante2ID S,T1.turno, " & vbCrLf
        query += "T2.Partecipante1ID E, T2.Partecipante2ID O " & vbCrLf
        query += "From ( " & vbCrLf
        query += "select TavoloNumero,ts.TorneoID,Partecipante1ID, Partecipante2ID,ts.turno " & vbCrLf
        query += "from TblTorneoSfida TS " & vbCrLf
        ' Pairs are matched to a match by round and pair number, so each pair record here belongs
        ' to one round.
        query += "left join TbltorneoCoppia Tc on (ts.turno = tc.turnoID and ts.coppia1Numero = tc.CoppiaNumerazione) " & vbCrLf
        query += "where ts.torneoid=" & PTorneoID & " and tc.torneoID=" & PTorneoID & " " & vbCrLf
        query += ") T1 , ( " & vbCrLf
        query += "select TavoloNumero,ts.TorneoID,Partecipante1ID, Partecipante2ID,ts.turno " & vbCrLf
        query += "from TblTorneoSfida TS " & vbCrLf
        query += "left join TbltorneoCoppia Tc on (ts.turno = tc.turnoID and ts.coppia2Numero = tc.CoppiaNumerazione) " & vbCrLf
        query += "where ts.torneoid=" & PTorneoID & " and tc.torneoID=" & PTorneoID & " " & vbCrLf
        query += ") T2 " & vbCrLf
        ' The two halves are joined on table number and round, putting both sides of a table in
        ' one row.
        query += "where T1.tavolonumero = t2.tavolonumero and T1.turno = t2.turno " & vbCrLf

        Try
            ds = db.GetDS(query)
        Catch ex As Exception
            Return result
        End Try
        ' An empty DataTable comes back when the query fails or returns no table.
        If ds.Tables.Count > 0 Then
            result = ds.Tables(0)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Returns each pair with both players' user names, total points as VP, total result and
    ''' highest group, ordered by group and then by VP and result descending.
    ''' </summary>
    Public Shared Function GetDTClassifica(ByVal TorneoID As Integer) As DataTable
        Dim i As Integer = 0
        Dim query As String = ""
        Dim db As MySQLConnection = New MySQLConnection("")
        Dim ds As New DataSet()
        Dim result As New DataTable
        query = "select TA.CoppiaID,TA.CoppiaNumerazione," & vbCrLf
        query += "UsernameI,UsernameII,Partecipante1ID,Partecipante2ID,VP,Risultato,Girone " & vbCrLf
        query += "from ( " & vbCrLf
        query += "select Username UsernameI,Partecipante1ID,CoppiaID,CoppiaNumerazione from " & vbCrLf
        query += "(select * " & vbCrLf
        query += "from TblTorneoCoppia a " & vbCrLf
        query += "where torneoID=" & TorneoID & ") b " & vbCrLf
        query += "left join TblTorneoPartecipante c on b.Partecipante1ID=c.PartecipanteID " & vbCrLf
        query += "left join aspnet_users d on d.UserID=c.AssociatoID " & vbCrLf
        query += ") TA," & vbCrLf
        query += "( " & vbCrLf
        query += "select Username UsernameII,Partecipante2ID,CoppiaID,CoppiaNumerazione from " & vbCrLf
        query += "(select * from TblTorneoCoppia a where torneoID=" & TorneoID & ") b " & vbCrLf
        query += "left join TblTorneoPartecipante c on b.Partecipante2ID=c.PartecipanteID " & vbCrLf
        query += "left join aspnet_users d on d.UserID=c.AssociatoID "
        query += ") TB, " & vbCrLf
        ' Scores are summed over all rounds; the join below matches their CoppiaID to the pair's
        ' CoppiaNumerazione, since the standing rows store the pair number in that column.
        query += "(select sum(Punteggio) VP,sum(Risultato) Risultato,coppiaID,max(girone) Girone " & vbCrLf
        query += "from tblTorneoclassificaposizione " & vbCrLf
        query += "where torneoID=" & TorneoID & " " & vbCrLf
        query += "group by coppiaID) TC " & vbCrLf
        query += "" & vbCrLf
        query += "" & vbCrLf
        query += "where TA.CoppiaID = TB.CoppiaID " & vbCrLf
        query += "and TC.CoppiaID = TA.CoppiaNumerazione "
        query += "Order by Girone,VP desc,Risultato desc"
        query += ""

        Try
            ds = db.GetDS(query)
        Catch ex As Exception
            Return result
        End Try
        If ds.Tables.Count > 0 Then
            result = ds.Tables(0)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Individual standings read straight from participant totals, with the user name breaking
    ''' ties.
    ''' </summary>
    Public Shared Function GetDTClassificaUCT(ByVal TorneoID As Integer) As DataTable
        Dim i As Integer = 0
        Dim query As String = ""
        Dim db As MySQLConnection = New MySQLConnection("")
        Dim ds As New DataSet()
        Dim result As New DataTable

        query &= "Select Username,Punteggio vp, Risultato from TbltorneoPartecipante " & vbCrLf
        query &= "left join aspnet_users on tbltorneoPartecipante.AssociatoId=aspnet_users.UserID " & vbCrLf
        query &= "where torneoID=" & TorneoID & vbCrLf
        query &= "Order by vp desc, Risultato desc, username" & vbCrLf
        query &= "" & vbCrLf
        query &= "" & vbCrLf
        query &= "" & vbCrLf
        query &= "" & vbCrLf
        query &= "" & vbCrLf
        Try
            ds = db.GetDS(query)
        Catch ex As Exception
            Return result
        End Try
        If ds.Tables.Count > 0 Then
            result = ds.Tables(0)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Pairs participants at random for round PTurnoID, avoiding partnerships stored in any
    ''' round of this tournament, and saves each pair. With an odd participant count the last
    ''' one left is not paired.
    ''' </summary>
    Public Shared Function CalcolaCoppieUCT(ByVal PTorneoID As Integer, ByVal PTurnoID As Integer) As Collection(Of Coppia)
        Dim dsPartner As New DataSet()
        ' Every stored pair of the tournament, across all rounds, is loaded once and used as the
        ' list of partnerships to avoid; pairs saved during this call are not added to it.
        dsPartner = Coppia.GetDS("TorneoID=" & PTorneoID, "TurnoID,CoppiaNumerazione")
        Dim Partecipanti As Collection(Of Partecipante)
        ' Sorted best score first; removals keep this order, which the fallback below relies on.
        Partecipanti = Partecipante.GetItems("TorneoID=" & PTorneoID, "Punteggio desc")
        Dim nuovacoppia As New Coppia
        Dim result As New Collection(Of Coppia)
        Dim tentativi As Integer = 0
        ' Runs while two or more participants remain and the last search stayed under 100
        ' attempts; tentativi restarts at 0 for each new pair.
        While Partecipanti.Count > 1 And tentativi < 100
            tentativi = 0
            ' CInt rounds, so indices cover 0 to Count − 1 with the two ends half as likely; both
            ' are redrawn until they differ.
            Dim ix1 As Integer = CInt((Partecipanti.Count - 1) * Rnd())
            Dim ix2 As Integer = CInt((Partecipanti.Count - 1) * Rnd())
            While ix2 = ix1
                ix1 = CInt((Partecipanti.Count - 1) * Rnd())
                ix2 = CInt((Partecipanti.Count - 1) * Rnd())
            End While
            'recupero l'elenco degli accoppiamenti disponibili
            Dim rifQ As String = ""
            rifQ = "( partecipante1ID=" & Partecipanti.Item(ix1).PartecipanteID & " and partecipante2ID=" & Partecipanti.Item(ix2).PartecipanteID & ") or "
            rifQ &= "( partecipante1ID=" & Partecipanti.Item(ix2).PartecipanteID & " and partecipante2ID=" & Partecipanti.Item(ix1).PartecipanteID & ")  "
            ' DataTable.Select finds stored pairs holding these two participants in either order.
            Dim Righe() As DataRow = dsPartner.Tables(0).Select(rifQ)

            ' While that partnership exists, ix2 steps forward cyclically, skipping ix1, up to 100
            ' times for this pair.
            While Righe.Length > 0 And tentativi < 100
                ix2 = (ix2 + 1) Mod Partecipanti.Count
                While ix2 = ix1
                    ix2 = (ix2 + 1) Mod Partecipanti.Count
                End While

                rifQ = "( partecipante1ID=" & Partecipanti.Item(ix1).PartecipanteID & " and partecipante2ID=" & Partecipanti.Item(ix2).PartecipanteID & ") or "
                rifQ &= "( partecipante1ID=" & Partecipanti.Item(ix2).PartecipanteID & " and partecipante2ID=" & Partecipanti.Item(ix1).PartecipanteID & ")  "
                Righe = dsPartner.Tables(0).Select(rifQ)
                tentativi += 1
            End While
            ' When the attempts run out the last candidate is still saved, and the outer loop then
            ' ends, leaving the rest to the fallback below.
            nuovacoppia = New Coppia
            With nuovacoppia
                .Partecipante1ID = Partecipanti.Item(ix1).PartecipanteID
                .Partecipante2ID = Partecipanti.Item(ix2).PartecipanteID
                .TorneoID = PTorneoID
                .TurnoID = PTurnoID
                ' The pair's number comes from Coppia.GetMaxNumeroCoppia for this tournament and
                ' round before AddNew saves it.
                .CoppiaNumerazione = Coppia.GetMaxNumeroCoppia(PTorneoID, PTurnoID)
                .Confermato = 1
                .AddNew()
            End With
            result.Add(nuovacoppia)
            ' The higher index is removed first so the lower one still points at the same
            ' participant.
            If ix1 > ix2 Then : Partecipanti.RemoveAt(ix1)
                Partecipanti.RemoveAt(ix2)
            Else
                Partecipanti.RemoveAt(ix2)
                Partecipanti.RemoveAt(ix1)
            End If
        End While
        ' The fallback pairs first with last among those left, i.e. highest remaining score with
        ' lowest, without checking past partnerships.
        If tentativi >= 100 Then
            While Partecipanti.Count > 1
                nuovacoppia = New Coppia
                With nuovacoppia
                    .Partecipante1ID = Partecipanti.Item(0).PartecipanteID
                    .Partecipante2ID = Partecipanti.Item(Partecipanti.Count - 1).PartecipanteID
                    .TorneoID = PTorneoID
                    .TurnoID = PTurnoID
                    .CoppiaNumerazione = Coppia.GetMaxNumeroCoppia(PTorneoID, PTurnoID)
                    .Confermato = 1
                    .AddNew()
                End With
                result.Add(nuovacoppia)
                Partecipanti.RemoveAt(0)
                Partecipanti.RemoveAt(Partecipanti.Count - 1)
            End While
        End If
        Return result
    End Function
    ''' <summary>
    ''' Creates new random partnerships for the round, then seats them two by two at random tables,
    ''' trying to avoid a table where the same partnerships already met in the same seats; returns
    ''' an instance holding the new standing rows and the round.
    ''' </summary>
    Public Shared Function DefinisciTurnoUNOCONTROTUTTI(ByVal TorneoID As Integer, ByVal TurnoID As Integer, Optional ByVal NCG As Integer = 0) As TorneoClassifica

        Dim result As New TorneoClassifica
        result.TorneoID = TorneoID

        'CaricoCoppie 
        Dim rifNumerazione As String = "CoppiaNumerazione" ' ordinamento per Nome -CoppiaNumerazione
        Dim rifCoppiaNumerazione As String = "torneoID=" & TorneoID
        Dim Coppie As New Collection(Of Coppia)
        ' CalcolaCoppieUCT saves the new pairs and returns them; with an odd number of pairs one
        ' is left without a table.
        Coppie = CalcolaCoppieUCT(TorneoID, TurnoID)
        Dim NumCoppieDispari As Boolean = Coppie.Count Mod 2 = 0 = False
        ' Here the value is also the number of tables built: 7 pairs give 3, 5 pairs give 2,
        ' because integer division drops the half.
        Dim NumCalcoloSfide As Integer = Coppie.Count \ 2
        Dim coppieSXTavolo As New ArrayList(NumCalcoloSfide)
        Dim coppieDXTavolo As New ArrayList(NumCalcoloSfide)

        ' The round is fetched by number and tournament, and its match list is replaced by the
        ' tables built here.
        Dim Turno As Turno = Turno.GetItem(TurnoID, TorneoID)

        Turno.Sfide = New Collection(Of Sfida)

        Dim IncontriNumero As Integer = 0

        Dim tblAppogio As DataTable
        ' Previous tables of the tournament as N, S, E, O participant IDs, used to spot repeated
        ' meetings.
        tblAppogio = GetDTSfidePartecipanti(TorneoID)
        Dim accop1, accop2 As Integer
        accop1 = CInt((NumCalcoloSfide - 1) * Rnd())
        accop2 = CInt((NumCalcoloSfide - 1) * Rnd())
        Dim tentativi As Integer = 0
        ' Tables are filled from the highest number down; at step SXpair, 2 × SXpair pairs remain
        ' (plus one if odd) and both are drawn from indices 0 to SXpair, so with 4 pairs step 2
        ' picks from the first three and step 1 takes the last two.
        For SXpair As Integer = NumCalcoloSfide To 1 Step -1
            Dim rifQ As String = ""
            accop1 = 0
            accop2 = 0
            While accop2 = accop1
                ' CInt(SXpair * Rnd()) rounds, so indices 0 and SXpair are half as likely as those
                ' between.
                accop1 = CInt(SXpair * Rnd())
                accop2 = CInt(SXpair * Rnd())
            End While
            rifQ = " N=" & Coppie.Item(accop1).Partecipante1ID & " and S=" & Coppie.Item(accop1).Partecipante2ID & " and "
            rifQ &= " E=" & Coppie.Item(accop2).Partecipante1ID & " and O=" & Coppie.Item(accop2).Partecipante2ID & "  "
            ' A hit means the same participants sat as N–S against E–O before; the reverse seating
            ' is not looked up.
            Dim Rows() As DataRow = tblAppogio.Select(rifQ)
            ' tentativi is not reset per table, so the 50 retries are a budget for the whole round
            ' and later tables may keep a repeated draw.
            While Rows.Length > 0 And tentativi < 50
                accop1 = 0
                accop2 = 0
                While accop2 = accop1
                    accop1 = CInt(SXpair * Rnd())
                    accop2 = CInt(SXpair * Rnd())
                End While
                rifQ = " N=" & Coppie.Item(accop1).Partecipante1ID & " and S=" & Coppie.Item(accop1).Partecipante2ID & " and "
                rifQ &= " E=" & Coppie.Item(accop2).Partecipante1ID & " and O=" & Coppie.Item(accop2).Partecipante2ID & "  "
                Rows = tblAppogio.Select(rifQ)
                tentativi += 1
            End While
            'a1 ha il numero al tavolo
            Dim ClassificaPosizione As New ClassificaPosizione
            ' Both pairs get a zero-score row for this round in group 0, saved at once.
            With ClassificaPosizione
                .TorneoID = TorneoID
                .Punteggio = 0
                .Risultato = 0
                .TurnoID = TurnoID
                .Girone = 0
                .CoppiaID = Coppie.Item(accop1).CoppiaNumerazione
                .AddNew()
            End With
            result.ClassificaPosizioni.Add(ClassificaPosizione)
            'a2 ha il numero al tavolo
            ClassificaPosizione = New ClassificaPosizione
            With ClassificaPosizione
                .TorneoID = TorneoID
                .Punteggio = 0
                .Risultato = 0
                .TurnoID = TurnoID
                .Girone = 0
                .CoppiaID = Coppie.Item(accop2).CoppiaNumerazione
                .AddNew()
            End With
            result.ClassificaPosizioni.Add(ClassificaPosizione)
            Dim SfidaNuova As New Sfida ' definisco un oggetto sfida
            With SfidaNuova
                .TorneoID = TorneoID ' associo il numero del torneo
                .Turno = TurnoID       ' associo il numero del turno
                .SfidaData = Turno.TurnoData
                .Coppia1Numero = Coppie.Item(accop1).CoppiaNumerazione ' associo il numero della coppia N
                .Coppia2Numero = Coppie.Item(accop2).CoppiaNumerazione ' associo il numero della coppia S
                .Stato = Sfida.SfidaStato.Creata
                ' Match and table number are the descending SXpair, so the first table built is
                ' the highest.
                .SfidaNumero = SXpair          ' associo il numero della sfida
                .TavoloNumero = SXpair         ' associo il numero del tavolo
                .SfidaID = SfidaNuova.AddNew()           ' Salvo la sfida e assegno il contatore
            End With
            ' Index 0 of each list belongs to the highest-numbered table; the right list gets the
            ' pair stored as Coppia1 and the left list the one stored as Coppia2.
            coppieDXTavolo.Add(Coppie.Item(accop1).CoppiaNumerazione.ToString)
            coppieSXTavolo.Add(Coppie.Item(accop2).CoppiaNumerazione.ToString)
            Turno.Sfide.Add(SfidaNuova)
            ' Aggiungo la collection delle sfide
            'Assegno le coppie per tavolo e le Assegno al turno, quindi salvo il turno
            If (accop1) > accop2 Then
                ' The higher index is removed first so the lower index stays valid.
                Coppie.RemoveAt(accop1)
                Coppie.RemoveAt(accop2)
            Else
                Coppie.RemoveAt(accop2)
                Coppie.RemoveAt(accop1)
            End If
        Next
        Turno.coppieSXTavolo = coppieSXTavolo
        Turno.coppieDXTavolo = coppieDXTavolo

        ' Aggiungo la collection delle sfide


        Turno.Update()
        ' Update has already saved the seat lists on the round before it is added to the result.
        result.Turni.Add(Turno)
        Return result
    End Function

End Class
