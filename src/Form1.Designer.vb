<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.Label_Strefa = New System.Windows.Forms.Label()
        Me.Button_OdswiezLP = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ComboBox_Dodatek = New System.Windows.Forms.ComboBox()
        Me.ComboBox_ListyPlac = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Button_Konfiguracja_Dodatków = New System.Windows.Forms.Button()
        Me.Button_WczytajPlik = New System.Windows.Forms.Button()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox1.SuspendLayout()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Location = New System.Drawing.Point(132, 174)
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Zapisz.BackgroundImage = CType(resources.GetObject("Button_Zapisz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Zapisz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Zapisz.Image = CType(resources.GetObject("Button_Zapisz.Image"), System.Drawing.Image)
        Me.Button_Zapisz.Location = New System.Drawing.Point(625, 11)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(197, 48)
        Me.Button_Zapisz.TabIndex = 83
        Me.Button_Zapisz.Text = "Rozpocznij przeliczanie"
        Me.Button_Zapisz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.Button_Zapisz, "Rozpocznij przeliczanie wypłat")
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'Label_Strefa
        '
        Me.Label_Strefa.AutoSize = True
        Me.Label_Strefa.Location = New System.Drawing.Point(257, 16)
        Me.Label_Strefa.Name = "Label_Strefa"
        Me.Label_Strefa.Size = New System.Drawing.Size(57, 13)
        Me.Label_Strefa.TabIndex = 93
        Me.Label_Strefa.Text = "Lista płac:"
        '
        'Button_OdswiezLP
        '
        Me.Button_OdswiezLP.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_OdswiezLP.BackgroundImage = CType(resources.GetObject("Button_OdswiezLP.BackgroundImage"), System.Drawing.Image)
        Me.Button_OdswiezLP.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_OdswiezLP.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_OdswiezLP.Image = CType(resources.GetObject("Button_OdswiezLP.Image"), System.Drawing.Image)
        Me.Button_OdswiezLP.Location = New System.Drawing.Point(571, 11)
        Me.Button_OdswiezLP.Name = "Button_OdswiezLP"
        Me.Button_OdswiezLP.Size = New System.Drawing.Size(48, 48)
        Me.Button_OdswiezLP.TabIndex = 99
        Me.Button_OdswiezLP.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.Button_OdswiezLP, "Odśwież listy płac")
        Me.Button_OdswiezLP.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(193, 41)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(121, 13)
        Me.Label4.TabIndex = 95
        Me.Label4.Text = "Element do przeliczenia:"
        '
        'ComboBox_Dodatek
        '
        Me.ComboBox_Dodatek.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox_Dodatek.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_Dodatek.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboBox_Dodatek.FormattingEnabled = True
        Me.ComboBox_Dodatek.Location = New System.Drawing.Point(320, 38)
        Me.ComboBox_Dodatek.Name = "ComboBox_Dodatek"
        Me.ComboBox_Dodatek.Size = New System.Drawing.Size(216, 21)
        Me.ComboBox_Dodatek.TabIndex = 94
        '
        'ComboBox_ListyPlac
        '
        Me.ComboBox_ListyPlac.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox_ListyPlac.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_ListyPlac.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboBox_ListyPlac.FormattingEnabled = True
        Me.ComboBox_ListyPlac.Location = New System.Drawing.Point(320, 11)
        Me.ComboBox_ListyPlac.Name = "ComboBox_ListyPlac"
        Me.ComboBox_ListyPlac.Size = New System.Drawing.Size(245, 21)
        Me.ComboBox_ListyPlac.TabIndex = 102
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.Button_Konfiguracja_Dodatków)
        Me.GroupBox1.Controls.Add(Me.Button_WczytajPlik)
        Me.GroupBox1.Controls.Add(Me.DGV)
        Me.GroupBox1.Controls.Add(Me.ComboBox_ListyPlac)
        Me.GroupBox1.Controls.Add(Me.Button_Zapisz)
        Me.GroupBox1.Controls.Add(Me.Button_OdswiezLP)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.ComboBox_Dodatek)
        Me.GroupBox1.Controls.Add(Me.Label_Strefa)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GroupBox1.Location = New System.Drawing.Point(12, 27)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(828, 322)
        Me.GroupBox1.TabIndex = 100
        Me.GroupBox1.TabStop = False
        '
        'Button_Konfiguracja_Dodatków
        '
        Me.Button_Konfiguracja_Dodatków.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Konfiguracja_Dodatków.BackgroundImage = CType(resources.GetObject("Button_Konfiguracja_Dodatków.BackgroundImage"), System.Drawing.Image)
        Me.Button_Konfiguracja_Dodatków.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Konfiguracja_Dodatków.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Konfiguracja_Dodatków.Image = CType(resources.GetObject("Button_Konfiguracja_Dodatków.Image"), System.Drawing.Image)
        Me.Button_Konfiguracja_Dodatków.Location = New System.Drawing.Point(542, 36)
        Me.Button_Konfiguracja_Dodatków.Name = "Button_Konfiguracja_Dodatków"
        Me.Button_Konfiguracja_Dodatków.Size = New System.Drawing.Size(24, 24)
        Me.Button_Konfiguracja_Dodatków.TabIndex = 126
        Me.Button_Konfiguracja_Dodatków.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.Button_Konfiguracja_Dodatków, "Konfiguracja dodatków / potrąceń")
        Me.Button_Konfiguracja_Dodatków.UseVisualStyleBackColor = True
        '
        'Button_WczytajPlik
        '
        Me.Button_WczytajPlik.BackgroundImage = CType(resources.GetObject("Button_WczytajPlik.BackgroundImage"), System.Drawing.Image)
        Me.Button_WczytajPlik.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_WczytajPlik.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_WczytajPlik.Image = CType(resources.GetObject("Button_WczytajPlik.Image"), System.Drawing.Image)
        Me.Button_WczytajPlik.Location = New System.Drawing.Point(6, 11)
        Me.Button_WczytajPlik.Name = "Button_WczytajPlik"
        Me.Button_WczytajPlik.Size = New System.Drawing.Size(176, 48)
        Me.Button_WczytajPlik.TabIndex = 125
        Me.Button_WczytajPlik.Text = "Wczytaj plik (XLS)"
        Me.Button_WczytajPlik.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.Button_WczytajPlik, "Wczytaj plik dodatków / potrąceń")
        Me.Button_WczytajPlik.UseVisualStyleBackColor = True
        '
        'DGV
        '
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.AllowUserToDeleteRows = False
        Me.DGV.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Location = New System.Drawing.Point(6, 65)
        Me.DGV.Name = "DGV"
        Me.DGV.ReadOnly = True
        Me.DGV.RowHeadersVisible = False
        Me.DGV.RowTemplate.Height = 16
        Me.DGV.Size = New System.Drawing.Size(816, 251)
        Me.DGV.TabIndex = 124
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(852, 390)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(858, 396)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Import DorreLor4"
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents Button_Zapisz As System.Windows.Forms.Button
    Friend WithEvents Label_Strefa As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ComboBox_Dodatek As System.Windows.Forms.ComboBox
    Public WithEvents Button_OdswiezLP As System.Windows.Forms.Button
    Friend WithEvents ComboBox_ListyPlac As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents DGV As System.Windows.Forms.DataGridView
    Public WithEvents Button_WczytajPlik As System.Windows.Forms.Button
    Public WithEvents Button_Konfiguracja_Dodatków As Button
    Friend WithEvents ToolTip1 As ToolTip
End Class
