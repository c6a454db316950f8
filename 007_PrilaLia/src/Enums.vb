''' <summary>
''' PrilaLia's enumerations (IsActive, FrmNewEditModes, ...) are ERP_Common's.
''' </summary>
Public Class Enums
    Inherits ERP_Common.Enums
End Class
