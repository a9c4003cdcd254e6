' Stand-in for System.Data.OleDb and its Jet engine, which Mono does not provide (its OleDb throws
' NotImplementedException in the constructor and the finalizer). Compiled into the program, it
' shadows System.Data's types with just the members mdl_vaninfo.vb calls. Open fails as it does on
' a machine with no Jet provider, so the caller takes its own ERR path.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String

        Public Sub Open()
            Throw New InvalidOperationException("The 'Microsoft.Jet.OLEDB.4.0' provider is not registered on the local machine.")
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        Public Function ExecuteReader() As OleDbDataReader
            Connection.Open()
            Return Nothing
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Public ReadOnly Property HasRows As Boolean
        Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return DBNull.Value
            End Get
        End Property

        Public Function Read() As Boolean
            Return False
        End Function

        Public Sub Close()
        End Sub
    End Class

End Namespace
