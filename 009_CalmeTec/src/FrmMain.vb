Imports System.IO.Path
Imports System.ComponentModel


''' <summary>
''' Module     : VisualizzatoreEventi
''' Description: Questo software serve a verificare gli accessi
'''               ai computer in rete  
''' Date       : 04/06/2006 
''' 
''' </summary>
''' <remarks></remarks>
Public Class FrmMain

    ' Inizializzazione di FrmMain
    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

    End Sub

#Region " Visualizzatore Sinistro "

    ''' <summary>
    ''' Load satusbar variables
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadStatusBar()
        'Application Name
        Me.stbpSource.Text = "Applicazione : " & clEvent.SourceName
        'Log Name
        Me.stbpLog.Text = "Contenitore : " & clEvent.Log
        'Machine Name
        Me.stbpMachineName.Text = "Macchina : " & clEvent.MachineName
    End Sub ' LoadStatusBar

    ''' <summary>
    ''' Satatus work cursor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StatusWork()
        Me.stbStatus.Text = "Stato : Working"
        Me.Cursor = Cursors.WaitCursor
    End Sub


    ''' <summary>
    ''' Status ready cursor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StatusReady()
        Me.stbStatus.Text = "Stato : Ready"
        Me.Cursor = Cursors.Arrow
    End Sub


#End Region

#Region " Form Control "

    ''' <summary>
    ''' Load FrmMain
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FrmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Working
        StatusWork()

        'Load status bar informations
        LoadStatusBar()

        'Load listview events using linstview datailes
        clEvent.EventLoad(LvwEvents)

        'Ready
        StatusReady()

    End Sub 'FrmMain_Load

    ''' <summary>
    ''' Open a form with the selected property
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LvwEvents_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LvwEvents.DoubleClick
        If LvwEvents.SelectedItems.Count = 0 Then Exit Sub
        'Call property window
        clEvent.CallProperty(LvwEvents.SelectedItems(0))
    End Sub 'LvwEvents_DoubleClick


#End Region

    ''' <summary>
    ''' On close confirm
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FrmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Const strMsg As String = "Sicuri di voler uscire dal visualizzatore eventi?"
        Const strTitle As String = "Conferma Uscita"

        ' An MDI child closes without asking; only a top-level window shows the exit confirmation.
        If Not Me.MdiParent Is Nothing Then Exit Sub

        ' Only an explicit No cancels the close; Yes lets it go on.
        If MsgBox(strMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, strTitle) = MsgBoxResult.No Then
            'stop close operation
            e.Cancel = True
        Else
        End If
    End Sub 'FrmMain_Closing



    Private Sub MnuNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuNew.Click

    End Sub


    ''' <summary>
    ''' Order listview elements by column
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LvwEvents_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LvwEvents.ColumnClick

        ' True means ascending. The designer starts the list as Ascending, so the first header
        ' click sorts descending.
        Dim blSortOrder As Boolean

        'descending or ascending
        If LvwEvents.Sorting = SortOrder.Ascending Then
            blSortOrder = False
            ' Sorting is switched before the new comparer is set, and assigning ListViewItemSorter
            ' then re-sorts the items by the clicked column in that order.
            LvwEvents.Sorting = SortOrder.Descending
        Else
            blSortOrder = True
            LvwEvents.Sorting = SortOrder.Ascending
        End If
        'change order by coulmn header click
        LvwEvents.ListViewItemSorter = New ListViewMan.ListViewItemComparer(e.Column, blSortOrder)

    End Sub


    ''' <summary>
    ''' New custom log
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MnuNuLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuNuLog.Click
        Dim frmNuovo As New FrmNew
        frmNuovo.ShowDialog()
        frmNuovo.Dispose()
    End Sub

    ''' <summary>
    ''' DoModal custom log
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MnuOpenLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuOpenLog.Click
        Dim frmDef As New FrmDef
        ' IdOp tells FrmDef which operation to run; this menu passes 0 for opening a log.
        frmDef.IdOp = 0
        frmDef.ShowDialog()
        'working
        StatusWork()
        'Load listview events
        clEvent.EventLoad(LvwEvents)
        'ready
        StatusReady()
        'load status bar informations
        LoadStatusBar()
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here once
        ' its work is done.
        frmDef.Dispose()
    End Sub

    ''' <summary>
    ''' Close Form
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub mnuExitLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExitLog.Click
        ' Close raises Closing, so this menu goes through the same exit confirmation.
        Me.Close()
    End Sub

    Private Sub MnuDeleteLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuDeleteLog.Click
        Dim frmDef As New FrmDef
        ' Same dialog as Open, with IdOp 2 for deleting a log.
        frmDef.IdOp = 2
        frmDef.ShowDialog()
        'reload log events
        clEvent.EventLoad(LvwEvents)
        frmDef.Dispose()
    End Sub

    Private Sub MnuEXPEntireLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuEXPEntireLog.Click
        Dim frmDefExp As New FrmDef
        frmDefExp.IdOp = 5
        frmDefExp.ShowDialog()
        frmDefExp.Dispose()
    End Sub

    Private Sub MnuEXPApplication_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuEXPApplication.Click
        Dim frmDefExp As New FrmDef
        frmDefExp.IdOp = 4
        frmDefExp.ShowDialog()
        frmDefExp.Dispose()

    End Sub

    Private Sub MnuEXPCurrentApplication_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuEXPCurrentApplication.Click
        Dim frmEXP As New FrmEXP
        frmEXP.ShowDialog()
        frmEXP.Dispose()
    End Sub

    Private Sub MnuClearLogContainer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuClearLogContainer.Click
        Dim frmDef As New FrmDef
        ' IdOp 6 makes FrmDef clear the log container.
        frmDef.IdOp = 6
        frmDef.ShowDialog()
        frmDef.Dispose()
    End Sub
End Class 'FrmMain
