' Holds an id, a description and a selected flag for one checkable item.
Option Strict On
Option Explicit On

Namespace Types
Public Structure DatoCheck

    Public Id As Int32
    Public Descrizione As String
    Public Selezionato As Boolean

End Structure
End Namespace
