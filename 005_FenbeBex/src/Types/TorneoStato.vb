' Enumerates five tournament states, numbered 0 to 4 in declared order.
Option Strict On
Option Explicit On

Namespace Types
Public Enum TorneoStato
    Aperto
    Svolgimento
    Riaperto
    Terminato
    Inviato
End Enum
End Namespace
