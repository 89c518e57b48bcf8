''' <summary>
''' Fills a DataGridView from "SELECT (select) AS alias, ... FROM from WHERE where" over the current Connection_Baza,
''' with one grid column for each Kolumna_Class, named by its alias.
''' </summary>
Public Class JKDGV_Class

    Public Class Kolumny_Class
        Inherits List(Of Kolumna_Class)

        Public Class Kolumna_Class
            Public Enum DGV_Typ_Kolumny_Enum
                Tekst_Nie_Sortuj_Sumuj_Grupuj
                Liczbowa_Sortuj_Sumuj
            End Enum
            Public DGV_CellAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft
            Public DGV_ColumnHeaderText As String = ""
            Public DGV_Display_Format As String = ""
            Public DGV_DomyslnieWidoczna As Boolean = True
            Public DGV_TylkoDoOdczytu As Boolean = True
            Public DGV_ToolTipText As String = ""
            Public DGV_WrapMode As Boolean = False
            Public DGV_Zablokuj_Pokazanie_Kolumny As Boolean = False
            Public DGV_Typ_Kolumny As DGV_Typ_Kolumny_Enum
            Public SQL_DataColumn_Select As String = ""
            Public SQL_DataColumn_Alias As String = ""
            Public _NumericUpDown_DecimalPlaces As Integer = 0
            Public _NumericUpDown_Minimum As Decimal = 0
            Public _NumericUpDown_Maximum As Decimal = 100
        End Class

        Public Sub AddNew(ByVal pKolumna As Kolumna_Class)
            Add(pKolumna)
        End Sub

        ''' <summary>
        ''' Changes the parameters of the column pAlias; Nothing leaves a parameter as it is. The grid column
        ''' follows, and with pOdswiez the grid is filled again.
        ''' </summary>
        Public Sub Zmien_Parametry_Kolumny(ByVal pDGV As DataGridView, ByVal pAlias As String, ByVal pNaglowek As Object, ByVal pWidoczna As Object,
                                           ByVal pTylkoDoOdczytu As Object, ByVal pFormat As Object, ByVal pSelect As Object, ByVal pToolTip As Object,
                                           ByVal pWyrownanie As Object, ByVal pOdswiez As Boolean, ByVal pZawijanie As Object, ByVal pTyp As Object)
            For Each pK In FindAll(Function(k) k.SQL_DataColumn_Alias = pAlias)
                If pNaglowek IsNot Nothing Then pK.DGV_ColumnHeaderText = pNaglowek
                If pWidoczna IsNot Nothing Then pK.DGV_DomyslnieWidoczna = pWidoczna
                If pTylkoDoOdczytu IsNot Nothing Then pK.DGV_TylkoDoOdczytu = pTylkoDoOdczytu
                If pFormat IsNot Nothing Then pK.DGV_Display_Format = pFormat
                If pSelect IsNot Nothing Then pK.SQL_DataColumn_Select = pSelect
                If pToolTip IsNot Nothing Then pK.DGV_ToolTipText = pToolTip
                If pWyrownanie IsNot Nothing Then pK.DGV_CellAlignment = pWyrownanie
                If pZawijanie IsNot Nothing Then pK.DGV_WrapMode = pZawijanie
                If pTyp IsNot Nothing Then pK.DGV_Typ_Kolumny = pTyp
                If pDGV.Columns.Contains(pAlias) Then Ustaw_Kolumne(pDGV.Columns(pAlias), pK)
            Next
            If pOdswiez AndAlso TypeOf pDGV.Tag Is JKDGV_Class Then CType(pDGV.Tag, JKDGV_Class).Odswiez_DGV(True, Nothing, False)
        End Sub
    End Class

    Private DGV As DataGridView
    Private Kolumny As Kolumny_Class
    Private DataSource_From As String
    Public Property DataSource_Where As String
    Public Property Pokaz_Wiersz_Sumowania As Boolean
    Private Widok As DataView

    ''' <summary>
    ''' The check boxes and the button are those of the grid's editing, searching and refresh bar, which the
    ''' program places on no form; they are kept, nothing is built for them.
    ''' </summary>
    Public Sub New(ByVal pDGV As DataGridView, ByVal pKolumny As Kolumny_Class, ByVal pCheckBox_EditOnGrid As CheckBox,
                   Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing,
                   Optional ByVal pCheckBox_AutoSzukanie As CheckBox = Nothing, Optional ByVal pButton_Odswiez As Button = Nothing,
                   Optional ByVal pWierszSumowania As Boolean = False, Optional ByVal p10 As Object = Nothing, Optional ByVal p11 As Object = Nothing,
                   Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Object = Nothing, Optional ByVal p14 As Object = Nothing,
                   Optional ByVal p15 As Object = Nothing, Optional ByVal p16 As Object = Nothing,
                   Optional ByVal pFrom As String = "", Optional ByVal pWhere As String = "")
        DGV = pDGV
        Kolumny = pKolumny
        DataSource_From = pFrom
        DataSource_Where = pWhere
        Pokaz_Wiersz_Sumowania = pWierszSumowania
        DGV.Tag = Me
        DGV.AutoGenerateColumns = False
        DGV.Columns.Clear()
        For Each pK In Kolumny
            Dim pKol As New DataGridViewTextBoxColumn With {.Name = pK.SQL_DataColumn_Alias, .DataPropertyName = pK.SQL_DataColumn_Alias}
            Ustaw_Kolumne(pKol, pK)
            DGV.Columns.Add(pKol)
        Next
        If Pole_Displayed IsNot Nothing Then
            AddHandler DGV.CellPainting, AddressOf Oznacz_Wyswietlona
            DGV.RowTemplate.Height = Math.Max(DGV.RowTemplate.Height, DGV.Font.Height + 8)
        End If
    End Sub

    ' Mono never marks a cell as displayed (DataGridViewCell.Displayed stays False), so a painted cell is marked here
    ' and its row painted once more; the .NET Framework has no such field and does it itself. Mono also draws no text
    ' in a row lower than a line with its margins.
    Private Shared ReadOnly Pole_Displayed As Reflection.FieldInfo = GetType(DataGridViewCell).GetField("displayed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

    Private Sub Oznacz_Wyswietlona(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
        Dim pKomorka As DataGridViewCell = DGV.Rows(e.RowIndex).Cells(e.ColumnIndex)
        If pKomorka.Displayed Then Exit Sub
        Pole_Displayed.SetValue(pKomorka, True)
        DGV.InvalidateRow(e.RowIndex)
    End Sub

    Private Shared Sub Ustaw_Kolumne(ByVal pKol As DataGridViewColumn, ByVal pK As Kolumny_Class.Kolumna_Class)
        pKol.HeaderText = pK.DGV_ColumnHeaderText
        pKol.Visible = pK.DGV_DomyslnieWidoczna
        pKol.ReadOnly = pK.DGV_TylkoDoOdczytu
        pKol.ToolTipText = pK.DGV_ToolTipText
        pKol.DefaultCellStyle.Alignment = pK.DGV_CellAlignment
        pKol.DefaultCellStyle.Format = pK.DGV_Display_Format
        pKol.DefaultCellStyle.WrapMode = IIf(pK.DGV_WrapMode, DataGridViewTriState.True, DataGridViewTriState.False)
        pKol.SortMode = IIf(pK.DGV_Typ_Kolumny = Kolumny_Class.Kolumna_Class.DGV_Typ_Kolumny_Enum.Liczbowa_Sortuj_Sumuj, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
    End Sub

    Public Function SQL() As String
        Return "SELECT " & String.Join(", ", Kolumny.Select(Function(k) "(" & k.SQL_DataColumn_Select & ") AS " & k.SQL_DataColumn_Alias)) &
            " FROM " & DataSource_From & IIf((DataSource_Where & "").Trim = "", "", " WHERE " & DataSource_Where)
    End Function

    ''' <summary>
    ''' Runs the query again on the current connection and binds the grid, keeping the row filter.
    ''' </summary>
    Public Sub Odswiez_DGV(ByVal pZachowajPozycje As Boolean, ByVal pObiekt As Object, ByVal pBezKomunikatu As Boolean)
        Dim pFiltr As String = If(Widok Is Nothing, "", Widok.RowFilter)
        Dim pDT As New DataTable
        Try
            Using pDA As New SqlDataAdapter(New SqlCommand(SQL, Connection_Baza) With {.CommandTimeout = 60})
                pDA.Fill(pDT)
            End Using
        Catch ex As Exception
            If Not pBezKomunikatu Then JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "Błąd", ex.Message, "",
                                                    _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
        End Try
        Widok = New DataView(pDT) With {.RowFilter = pFiltr}
        DGV.DataSource = Widok
    End Sub

    Public Sub Usun_Filtry_DGV()
        If Widok IsNot Nothing Then Widok.RowFilter = ""
    End Sub

    Public Sub WierszSumowania_Ukryj()
        Pokaz_Wiersz_Sumowania = False
    End Sub

    ''' <summary>
    ''' Shows a hidden column unless the column is locked hidden.
    ''' </summary>
    Public Sub Pokaz_Kolumne(ByVal pAlias As String)
        If DGV.Columns(pAlias).Visible = False And Kolumny.Exists(Function(k) k.SQL_DataColumn_Alias = pAlias And Not k.DGV_Zablokuj_Pokazanie_Kolumny) Then DGV.Columns(pAlias).Visible = True
    End Sub

End Class
