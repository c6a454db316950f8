Namespace Common

    Public Module Common

#Region " MyFormatTime "
        ' The time now as "HH:mm".
        Public Function MyFormatTime() As String
            ' The invariant culture keeps ":" as the separator, and HH gives a 24-hour clock, so
            ' 2:05 in the afternoon reads "14:05".
            Return DateTime.Now.ToString("HH:mm", CultureInfo.InvariantCulture)
        End Function
#End Region

#Region " Json_AS_DataTable "
        ' Reads a JSON array of objects from URL_ into a table: one row an object, one text column a property.
        ' On an error the table is returned as far as it was filled.
        Public Function Json_AS_DataTable(ByVal URL_ As String) As DataTable
            Dim ReturnDT As New DataTable
            Try
                Dim strJson As String = ""
                Using WC_ As New Net.WebClient
                    WC_.Encoding = Encoding.UTF8
                    strJson = WC_.DownloadString(URL_)
                End Using

                Dim Serializer_ As New System.Web.Script.Serialization.JavaScriptSerializer
                ' Raises the serializer's length limit, so a large reply is not refused and turned
                ' into an empty table by the catch below.
                Serializer_.MaxJsonLength = Integer.MaxValue
                Dim Items_ As Object = Serializer_.DeserializeObject(strJson)
                ' A single object at the root is put into a one-item array, so the loops below
                ' handle it like a list.
                If TypeOf Items_ Is IDictionary(Of String, Object) Then Items_ = New Object() {Items_}

                Dim Objs_ As New List(Of IDictionary(Of String, Object))
                ' The first pass gives the table the union of all keys as text columns, so objects
                ' that lack some properties still fit; items that are not objects are skipped.
                For Each Item_ As Object In CType(Items_, IEnumerable)
                    Dim Obj_ As IDictionary(Of String, Object) = TryCast(Item_, IDictionary(Of String, Object))
                    If Obj_ Is Nothing Then Continue For
                    Objs_.Add(Obj_)
                    For Each Key_ As String In Obj_.Keys
                        If Not ReturnDT.Columns.Contains(Key_) Then ReturnDT.Columns.Add(Key_, GetType(String))
                    Next
                Next
                For Each Obj_ In Objs_
                    Dim Row_ As DataRow = ReturnDT.NewRow
                    ' A property that is missing or null stays DBNull. Numbers are written with
                    ' the invariant culture, so 1.5 becomes "1.5" whatever the machine's locale.
                    For Each KV In Obj_
                        If KV.Value IsNot Nothing Then Row_(KV.Key) = Convert.ToString(KV.Value, CultureInfo.InvariantCulture)
                    Next
                    ReturnDT.Rows.Add(Row_)
                Next
                ' Marks the filled rows as unchanged, so the caller sees no pending additions.
                ReturnDT.AcceptChanges()
            Catch ex As Exception
            End Try
            ' On any error, the table comes back with the columns and rows made so far, which may
            ' mean none at all.
            Return ReturnDT
        End Function

#End Region

    End Module

End Namespace
