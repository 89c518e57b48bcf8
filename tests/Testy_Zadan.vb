Public Class Testy_Zadan

    <Fact>
    Public Sub Z02_Okno_Glowne_Listy_Dodatki_Wyplaty()
        Dim f = Otworz()
        For Each r As DataGridViewRow In f.DGV.Rows
            Console.WriteLine(String.Join(" | ", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.OwningColumn.Name & "=" & c.Value & "/" & c.FormattedValue)))
        Next
        f.Close()
    End Sub

End Class
