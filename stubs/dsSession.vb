' Stand-in of the host program's session data set, in its plainest working form.
Namespace IO

    Public Class NULL
        ''' <summary>the weight of a record that carries none</summary>
        Public Const Weight As Double = -1
    End Class

    Public Class dsSession
        Inherits DataSet
        Public ReadOnly SessionHeader As New SessionHeaderDataTable
        Public ReadOnly SessionRecord As New SessionRecordDataTable

        Sub New()
            Tables.Add(SessionHeader)
            Tables.Add(SessionRecord)
        End Sub

        Public Class SessionHeaderDataTable
            Inherits DataTable

            Sub New()
                MyBase.New("SessionHeader")
                addColumns(Me, "Device", GetType(String), "SessionName", GetType(String), "SessionId", GetType(Integer), _
                    "SessionNum", GetType(Integer), "SessionDate", GetType(Date), "RecordCount", GetType(Integer), "Notes", GetType(String))
                For f As Integer = 1 To 5
                    addColumns(Me, "Field" & f & "Name", GetType(String), "Field" & f & "IsNum", GetType(Boolean), "Field" & f & "Width", GetType(Integer), _
                        "Field" & f & "Index", GetType(Integer), "Field" & f & "Value", GetType(String), "Field" & f & "Format", GetType(String))
                Next
            End Sub

            Public Function AddSessionHeaderRow(ByVal ParamArray values() As Object) As DataRow
                Return Rows.Add(values)
            End Function
        End Class

        Public Class SessionRecordDataTable
            Inherits DataTable

            Sub New()
                MyBase.New("SessionRecord")
                addColumns(Me, "SessionName", GetType(String), "EID", GetType(String), "RecordId", GetType(Integer), _
                    "Weight", GetType(Double), "TimeStamp", GetType(Date), "Field1", GetType(String), "Field2", GetType(String), _
                    "Field3", GetType(String), "Field4", GetType(String), "Field5", GetType(String))
            End Sub

            Public Function AddSessionRecordRow(ByVal ParamArray values() As Object) As DataRow
                Return Rows.Add(values)
            End Function
        End Class

        ''' <summary>adds columns given as name, type pairs</summary>
        Private Shared Sub addColumns(ByVal table As DataTable, ByVal ParamArray nameTypes() As Object)
            For i As Integer = 0 To nameTypes.Length - 1 Step 2
                table.Columns.Add(CStr(nameTypes(i)), CType(nameTypes(i + 1), Type))
            Next
        End Sub
    End Class

End Namespace
