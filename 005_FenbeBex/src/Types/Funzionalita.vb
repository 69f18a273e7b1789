' Enumerates four functional areas, numbered 0 to 3 in declared order.
Option Strict On
Option Explicit On

Namespace Types
Public Enum Funzionalita
    Associati
    Iscrizione
    DefinizioneTurni
    Associazione
End Enum
End Namespace
