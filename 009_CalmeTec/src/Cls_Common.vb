''' <summary>
''' Two enumerations: image kinds numbered from 1, and anchor positions numbered from 0.
''' </summary>
Public Enum ImageType
    Avatar = 1
    Image = 2
    Thumbnail = 3
End Enum

Public Enum AnchorPosition
    Top = 0
    Bottom = 1
    Middle = 2
    Left = 3
    Right = 4
End Enum
