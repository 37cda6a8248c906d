''' <summary>
''' Picks a panel's cell of the MasterFrame grid: a row from 0 to 9 and a column from 0 to 4,
''' read and written as "row:column".
''' </summary>
Public Class Form_LocationEditor
  Inherits System.Windows.Forms.Form

  Friend numRow As New NumericUpDown
  Friend numColumn As New NumericUpDown
  Friend btnOK As New Button
  Friend btnCancel As New Button

  Public Sub New()
    MyBase.New()
    Text = "Panel Location"
    FormBorderStyle = FormBorderStyle.FixedDialog
    MaximizeBox = False
    MinimizeBox = False
    ClientSize = New Size(250, 110)
    ' NumericUpDown's Minimum defaults to 0, so these limits give rows 0 to 9 and columns 0 to 4.
    ' These are the same ranges that the LocationStr setter clamps to.
    numRow.Maximum = 9
    numColumn.Maximum = 4
    AddRow("Row (0-9):", numRow, 10)
    AddRow("Column (0-4):", numColumn, 40)
    btnOK.Text = "OK"
    btnOK.DialogResult = DialogResult.OK
    btnOK.Location = New Point(80, 75)
    btnCancel.Text = "Cancel"
    btnCancel.DialogResult = DialogResult.Cancel
    btnCancel.Location = New Point(165, 75)
    Controls.AddRange(New Control() {btnOK, btnCancel})
    AcceptButton = btnOK
    CancelButton = btnCancel
  End Sub

  Private Sub AddRow(ByVal caption As String, ByVal num As NumericUpDown, ByVal top As Integer)
    Dim lbl As New Label
    lbl.Text = caption
    lbl.Location = New Point(10, top + 3)
    lbl.AutoSize = True
    num.Location = New Point(120, top)
    num.Width = 60
    Controls.AddRange(New Control() {lbl, num})
  End Sub

  Public Property LocationStr() As String
    Get
      ' Value is a Decimal. With no fractional part it prints as a whole number, so row 9 and
      ' column 4 read "9:4".
      Return numRow.Value.ToString & ":" & numColumn.Value.ToString
    End Get
    Set(ByVal Value As String)
      ' Appending ":" guarantees at least two parts, so sa(1) exists even for "3" or an empty
      ' string. "3" becomes row 3, column 0, and "" becomes 0:0.
      Dim sa() As String = (Value & ":").Split(":"c)
      Dim n As Integer
      ' Out-of-range numbers are clamped rather than rejected, because assigning a NumericUpDown a
      ' value outside its range throws. "12:-1" gives row 9, column 0, and text that is not an
      ' integer gives 0.
      numRow.Value = If(Integer.TryParse(sa(0), n), Math.Min(Math.Max(n, 0), 9), 0)
      numColumn.Value = If(Integer.TryParse(sa(1), n), Math.Min(Math.Max(n, 0), 4), 0)
    End Set
  End Property

End Class
