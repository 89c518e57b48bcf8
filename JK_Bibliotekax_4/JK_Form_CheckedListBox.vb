''' <summary>
''' A dialog with a check list; OK closes it with DialogResult.OK.
''' </summary>
Public Class JK_Form_CheckedListBox
    Inherits Form

    ''' <summary>
    ''' With CheckOnClick, one click checks or unchecks an item.
    ''' </summary>
    Public WithEvents CheckedListBox As New System.Windows.Forms.CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
    Public TSSL_Label_Tytul As New ToolStripStatusLabel
    Private Button_OK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK, .Visible = False}

    Public Sub New()
        Size = New Size(400, 450)
        StartPosition = FormStartPosition.CenterParent
        Dim pSS As New StatusStrip With {.Dock = DockStyle.Top}
        pSS.Items.Add(TSSL_Label_Tytul)
        ' Docked controls are laid out from the end of the collection, so the strip takes the top
        ' and the button the bottom before the filled list takes what is left; with the list last
        ' it would slide under them.
        Controls.AddRange(New Control() {CheckedListBox, Button_OK, pSS})
        AcceptButton = Button_OK
    End Sub

    Public Property Pokaz_Przycisk_OK As Boolean
        Get
            Return Button_OK.Visible
        End Get
        Set(value As Boolean)
            Button_OK.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Items are ListItem objects, so each is shown by its Name.
    ''' </summary>
    Public Sub Item_Add(ByVal pItem As ListItem, ByVal pZaznaczony As Boolean)
        CheckedListBox.Items.Add(pItem, pZaznaczony)
    End Sub

End Class
