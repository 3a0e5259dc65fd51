''' <summary>
''' A modal dialog for editing two whole-number print offsets, X and Y. The caller sets MarginX and
''' MarginY before showing it. Load then builds the labels, the two NumericUpDown boxes and the OK
''' and Cancel buttons in code, and fills the boxes from those fields. A stored value outside -1000
''' to 2000 makes NumericUpDown throw while the form loads. OK copies the box values back into the
''' fields and returns DialogResult.OK. Cancel leaves the fields as they were, so the caller should
''' read the properties only after OK. Enter and Esc press the buttons through AcceptButton and
''' CancelButton.
''' </summary>
Public Class FormPrintZure
    Inherits Form

    Private m_MarginX As Integer
    Private m_MarginY As Integer

    Private lblX As Label
    Private lblY As Label
    Private nudX As NumericUpDown
    Private nudY As NumericUpDown
    Private btnOK As Button
    Private btnCancel As Button

    Public Property MarginX() As Integer
        Get
            Return m_MarginX
        End Get
        Set(ByVal Value As Integer)
            m_MarginX = Value
        End Set
    End Property

    Public Property MarginY() As Integer
        Get
            Return m_MarginY
        End Get
        Set(ByVal Value As Integer)
            m_MarginY = Value
        End Set
    End Property

    Private Sub FormPrintZure_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' フォームの設定
        Me.Text = "印刷ずれ調整"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Width = 300
        Me.Height = 200

        ' Xラベルを作成
        lblX = New Label()
        lblX.Text = "Xずれ（＋で右、－で左）"
        lblX.AutoSize = True
        lblX.Top = 20
        lblX.Left = 20
        Me.Controls.Add(lblX)

        ' X入力欄を作成
        nudX = New NumericUpDown()
        nudX.Minimum = -1000
        nudX.Maximum = 2000
        nudX.Width = 80
        nudX.Left = 150
        nudX.Top = 15
        nudX.Value = m_MarginX
        Me.Controls.Add(nudX)

        ' Yラベルを作成
        lblY = New Label()
        lblY.Text = "Yずれ（＋で下、－で上）"
        lblY.AutoSize = True
        lblY.Top = 60
        lblY.Left = 20
        Me.Controls.Add(lblY)

        ' Y入力欄を作成
        nudY = New NumericUpDown()
        nudY.Minimum = -1000
        nudY.Maximum = 2000
        nudY.Width = 80
        nudY.Left = 150
        nudY.Top = 55
        nudY.Value = m_MarginY
        Me.Controls.Add(nudY)

        'OKボタンを作成
        btnOK = New Button()
        btnOK.Text = "OK"
        btnOK.Width = 80
        btnOK.Left = 60
        btnOK.Top = 110
        AddHandler btnOK.Click, AddressOf ButtonOK_Click
        Me.Controls.Add(btnOK)

        'キャンセルボタンを作成
        btnCancel = New Button()
        btnCancel.Text = "キャンセル"
        btnCancel.Width = 80
        btnCancel.Left = 150
        btnCancel.Top = 110
        AddHandler btnCancel.Click, AddressOf ButtonCancel_Click
        Me.Controls.Add(btnCancel)

        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    Private Sub ButtonOK_Click(sender As System.Object, e As System.EventArgs)
        m_MarginX = nudX.Value
        m_MarginY = nudY.Value
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As System.Object, e As System.EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
