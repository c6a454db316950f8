Namespace CRM
    ''' <summary>
    ''' The fixed attraction-level table (CR_Fix_AttractionType) that CR_Contact joins to show a
    ''' contact's attraction level.
    ''' </summary>
    Public Class CR_Fix_AttractionType
        Public Const TableName_ As String = "CR_Fix_AttractionType"
    End Class
End Namespace
