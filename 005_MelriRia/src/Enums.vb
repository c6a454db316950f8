''' <summary>The enums of MelriRia's controls.</summary>
Public Class Enums

    ''' <summary>The language of a control's captions (ucGridToolBar.CurrentLanguage).</summary>
    Public Enum Language
        Persian = 0
        English = 1
    End Enum

End Class
