' Stand-in for System.Data.OleDb (ACE Excel provider, Windows only): reads sheets with ExcelDataReader
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend Plik As String
        Public Sub New(s As String)
            Plik = Text.RegularExpressions.Regex.Match(s, "(?i)Data Source=([^;]*)").Groups(1).Value.Trim
        End Sub
        Public Sub Open()
            IO.File.OpenRead(Plik).Dispose()
        End Sub
        Public Sub Close()
        End Sub
        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend Sql As String, Con As OleDbConnection
        Public Sub New(s As String, c As OleDbConnection)
            Sql = s : Con = c
        End Sub
        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private C As OleDbCommand
        Public Sub New(c As OleDbCommand)
            Me.C = c
        End Sub
        Public Sub Dispose()
        End Sub

        ' HDR=Yes: first row names the columns; IMEX=1: every cell as text (invariant culture)
        Public Function Fill(t As DataTable) As Integer
            Dim m = Text.RegularExpressions.Regex.Match(C.Sql, "(?i)^\s*SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[(.*)\$\]\s*$")
            Dim ark = m.Groups(3).Value, n = If(m.Groups(2).Success, CInt(m.Groups(2).Value), Integer.MaxValue)
            Using s = IO.File.OpenRead(C.Con.Plik), r = ExcelDataReader.ExcelReaderFactory.CreateReader(s)
                Do
                    If String.Equals(r.Name, ark, StringComparison.OrdinalIgnoreCase) Then
                        If r.Read() Then
                            For i = 0 To r.FieldCount - 1
                                Dim k = Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture).Trim
                                t.Columns.Add(If(k = "" OrElse t.Columns.Contains(k), "F" & (i + 1), k), GetType(String))
                            Next
                            Do While t.Rows.Count < n AndAlso r.Read()
                                Dim w = t.NewRow
                                For i = 0 To t.Columns.Count - 1
                                    Dim v = r.GetValue(i)
                                    If v IsNot Nothing Then w(i) = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                                Next
                                t.Rows.Add(w)
                            Loop
                        End If
                        Return t.Rows.Count
                    End If
                Loop While r.NextResult()
            End Using
            Throw New Exception("Nie znaleziono arkusza '" & ark & "$' w pliku '" & C.Con.Plik & "' (the database engine could not find the object '" & ark & "$').")
        End Function
    End Class
End Namespace
