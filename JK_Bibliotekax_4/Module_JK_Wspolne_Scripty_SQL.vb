''' <summary>
''' SQL helpers over the current Connection_Baza and Tabela_WykonajPolecenie_Baza_Command. Each reports
''' its error with JK_Komunikat (unless pBezKomunikatu) and returns -1 (an empty table for Tabela_Select)
''' on failure. pTimeout is the command timeout in seconds, 0 keeps the command's own.
''' </summary>
Public Module Module_JK_Wspolne_Scripty_SQL

    Friend Function Polecenie(ByVal pSQL As String, ByVal pTimeout As Integer, ByVal ParamArray pParametry() As Object) As SqlCommand
        Dim pCmd As SqlCommand = Tabela_WykonajPolecenie_Baza_Command
        pCmd.Connection = Connection_Baza
        pCmd.CommandText = pSQL
        If pTimeout > 0 Then pCmd.CommandTimeout = pTimeout
        pCmd.Parameters.Clear()
        For i As Integer = 0 To pParametry.Length - 1
            pCmd.Parameters.AddWithValue("@p" & i, pParametry(i))
        Next
        Return pCmd
    End Function

    Private Sub Blad(ByVal ex As Exception, ByVal pSQL As String, ByVal pBezKomunikatu As Boolean)
        ' Blad only shows the error and never rethrows, so each caller returns its own failure
        ' value afterwards.
        If pBezKomunikatu Then Exit Sub
        JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "Błąd SQL", ex.Message & "||" & pSQL, "",
                     _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
    End Sub

    Public Function Tabela_Select(ByVal pKolumny As String, ByVal pTabela As String, ByVal pWhere As String, ByVal pOrderBy As String,
                                  ByVal pBezKomunikatu As Boolean, ByVal pTimeout As Integer) As DataTable
        Dim pDT As New DataTable
        ' A blank or Nothing WHERE or ORDER BY is left out, because & "" turns Nothing into "".
        ' For example ("ID, Nazwa", "dbo.T", " ", "Nazwa") gives SELECT ID, Nazwa FROM dbo.T ORDER
        ' BY Nazwa. Every part is inserted as raw SQL text.
        Dim pSQL As String = "SELECT " & pKolumny & " FROM " & pTabela &
            IIf((pWhere & "").Trim = "", "", " WHERE " & pWhere) & IIf((pOrderBy & "").Trim = "", "", " ORDER BY " & pOrderBy)
        Try
            Using pDA As New SqlDataAdapter(Polecenie(pSQL, pTimeout))
                pDA.Fill(pDT)
            End Using
        Catch ex As Exception
            Blad(ex, pSQL, pBezKomunikatu)
        End Try
        ' After an error the same table is returned, holding whatever rows Fill loaded before it
        ' failed.
        Return pDT
    End Function

    Public Function Tabela_WykonajPolecenie(ByVal pSQL As String, ByVal pBezKomunikatu As Boolean, ByVal pTimeout As Integer) As Integer
        Try
            ' ExecuteNonQuery returns -1 for statements such as CREATE or ALTER, so here -1 can
            ' also come back without any error.
            Return Polecenie(pSQL, pTimeout).ExecuteNonQuery()
        Catch ex As Exception
            Blad(ex, pSQL, pBezKomunikatu)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row and returns the identity it was given in pKolumnaID.
    ''' </summary>
    Public Function Tabela_Insert(ByVal pTabela As String, ByVal pKolumny As String, ByVal pWartosci As String, ByVal pKolumnaID As String,
                                  ByVal pKolumnaZwracana As String, ByVal pBezKomunikatu As Boolean, ByVal pTimeout As Integer) As Integer
        ' SCOPE_IDENTITY, run in the same batch, gives the identity created by this INSERT, and
        ' pKolumnaZwracana only names that result column. A table without an identity gives NULL,
        ' which fails the conversion to Integer and so goes through Blad and returns -1.
        Dim pSQL As String = "INSERT INTO " & pTabela & " (" & pKolumny & ") VALUES (" & pWartosci & "); SELECT CAST(SCOPE_IDENTITY() AS int) AS " & pKolumnaZwracana
        Try
            Return Polecenie(pSQL, pTimeout).ExecuteScalar()
        Catch ex As Exception
            Blad(ex, pSQL, pBezKomunikatu)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Creates [pSchemat].[pTabela] with the columns given (SQL) when it is missing: 1 created, 0 present, -1 error.
    ''' </summary>
    Friend Function Tabela_Utworz(ByVal pSchemat As String, ByVal pBaza As String, ByVal pTabela As String, ByVal pKolumnySQL As String) As Integer
        Dim pSQL As String = "SELECT OBJECT_ID(@p0)"
        Try
            ' OBJECT_ID is NULL when no object has that schema.table name in the connection's
            ' current database, so any other result means the table exists.
            If Not IsDBNull(Polecenie(pSQL, 0, pSchemat & "." & pTabela).ExecuteScalar()) Then Return 0
            pSQL = "CREATE TABLE [" & pBaza & "].[" & pSchemat & "].[" & pTabela & "] (" & pKolumnySQL & ")"
            Polecenie(pSQL, 0).ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            Blad(ex, pSQL, False)
            Return -1
        End Try
    End Function

    Public Function Tabela_Dodaj_Jak_Nie_Ma(ByVal pSchemat As String, ByVal pBaza As String, ByVal pTabela As String, ByVal pKolumnaID As String) As Integer
        Return Tabela_Utworz(pSchemat, pBaza, pTabela, "[" & pKolumnaID & "] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY")
    End Function

    ''' <summary>
    ''' Adds the column when it is missing (1), else sets its type (0); -1 on error.
    ''' </summary>
    Public Function Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma(ByVal pSchemat As String, ByVal pBaza As String, ByVal pTabela As String, ByVal pKolumna As String,
                                                          ByVal pTyp As String, ByVal pNull As Boolean, ByVal pDomyslna As String) As Integer
        Dim pNazwa As String = "[" & pBaza & "].[" & pSchemat & "].[" & pTabela & "]"
        Dim pSQL As String = "SELECT COL_LENGTH(@p0, @p1)"
        Try
            ' COL_LENGTH is NULL when either the table or the column is missing, so a missing
            ' table also takes the ADD branch, whose ALTER then fails and returns -1.
            If IsDBNull(Polecenie(pSQL, 0, pSchemat & "." & pTabela, pKolumna).ExecuteScalar()) Then
                ' pDomyslna is pasted after DEFAULT as SQL, so text needs its own quotes. For
                ' example "nvarchar(50)", False, "''" gives ADD [X] nvarchar(50) NOT NULL DEFAULT
                ' ''. SQL Server rejects adding a NOT NULL column without a default to a table
                ' that has rows.
                pSQL = "ALTER TABLE " & pNazwa & " ADD [" & pKolumna & "] " & pTyp & IIf(pNull, " NULL", " NOT NULL") & IIf(pDomyslna = "", "", " DEFAULT " & pDomyslna)
                Polecenie(pSQL, 0).ExecuteNonQuery()
                Return 1
            End If
            ' An existing column only has its type and nullability reapplied, and its default is
            ' left unchanged.
            pSQL = "ALTER TABLE " & pNazwa & " ALTER COLUMN [" & pKolumna & "] " & pTyp & IIf(pNull, " NULL", " NOT NULL")
            Polecenie(pSQL, 0).ExecuteNonQuery()
            Return 0
        Catch ex As Exception
            Blad(ex, pSQL, False)
            Return -1
        End Try
    End Function

End Module
