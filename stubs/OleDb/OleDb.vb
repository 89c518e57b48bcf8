' Stand-in for System.Data.OleDb (ACE Excel provider, Windows only): reads sheets with ExcelDataReader
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend Plik As String
        Public Sub New(connectionString As String)
            Plik = Text.RegularExpressions.Regex.Match(connectionString, "(?i)Data Source=([^;]*)").Groups(1).Value.Trim
        End Sub
        ''' <summary>
        ''' Open only checks that the file can be read, and Close does nothing here, unlike the real
        ''' connection.
        ''' </summary>
        Public Sub Open()
            IO.File.OpenRead(Plik).Dispose()
        End Sub
        Public Sub Close()
        End Sub
        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend Sql As String, Polaczenie As OleDbConnection
        Public Sub New(cmdText As String, connection As OleDbConnection)
            Sql = cmdText : Polaczenie = connection
        End Sub
        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private Polecenie As OleDbCommand
        Public Sub New(selectCommand As OleDbCommand)
            Polecenie = selectCommand
        End Sub
        Public Sub Dispose()
        End Sub

        ' HDR=Yes: first row names the columns; IMEX=1: every cell as text (invariant culture)
        Public Function Fill(tabela As DataTable) As Integer
            ' Only SELECT [TOP n] * FROM [Sheet$] is parsed, and HDR=Yes and IMEX=1 apply whatever
            ' the connection string says, unlike the provider.
            Dim pZapytanie = Text.RegularExpressions.Regex.Match(Polecenie.Sql, "(?i)^\s*SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[(.*)\$\]\s*$")
            Dim pArkusz = pZapytanie.Groups(3).Value, pLimit = If(pZapytanie.Groups(2).Success, CInt(pZapytanie.Groups(2).Value), Integer.MaxValue)
            Using pStrumien = IO.File.OpenRead(Polecenie.Polaczenie.Plik), pCzytnik = ExcelDataReader.ExcelReaderFactory.CreateReader(pStrumien)
                Do
                    If String.Equals(pCzytnik.Name, pArkusz, StringComparison.OrdinalIgnoreCase) Then
                        If pCzytnik.Read() Then
                            For i = 0 To pCzytnik.FieldCount - 1
                                Dim pNazwa = Convert.ToString(pCzytnik.GetValue(i), Globalization.CultureInfo.InvariantCulture).Trim
                                tabela.Columns.Add(If(pNazwa = "" OrElse tabela.Columns.Contains(pNazwa), "F" & (i + 1), pNazwa), GetType(String))
                            Next
                            Do While tabela.Rows.Count < pLimit AndAlso pCzytnik.Read()
                                Dim pWiersz = tabela.NewRow
                                For i = 0 To tabela.Columns.Count - 1
                                    Dim pWartosc = pCzytnik.GetValue(i)
                                    If pWartosc IsNot Nothing Then pWiersz(i) = Convert.ToString(pWartosc, Globalization.CultureInfo.InvariantCulture)
                                Next
                                tabela.Rows.Add(pWiersz)
                            Loop
                        End If
                        Return tabela.Rows.Count
                    End If
                Loop While pCzytnik.NextResult()
            End Using
            Throw New Exception("Nie znaleziono arkusza '" & pArkusz & "$' w pliku '" & Polecenie.Polaczenie.Plik & "' (the database engine could not find the object '" & pArkusz & "$').")
        End Function
    End Class
End Namespace
