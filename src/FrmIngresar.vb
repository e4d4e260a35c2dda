''' <summary>
''' A small dialog that asks for one item of a list: its caption, the label of the choice, the list,
''' the member shown, the member that is the value, and the value selected at first ("" for none).
''' </summary>
Public Class FrmIngresar
    Inherits Form

    Private ReadOnly lblDato As New Label
    Private ReadOnly cboDato As New ComboBox
    Private ReadOnly btnAceptar As New Button
    Private ReadOnly btnCancelar As New Button

    Public Sub New(titulo As String, etiqueta As String, lista As IList, miembroMostrado As String, miembroValor As String, valorInicial As Object)
        Text = titulo
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(360, 110)

        lblDato.Text = etiqueta
        lblDato.SetBounds(12, 15, 100, 20)
        cboDato.DropDownStyle = ComboBoxStyle.DropDownList
        cboDato.SetBounds(115, 12, 230, 21)
        cboDato.DisplayMember = miembroMostrado
        cboDato.ValueMember = miembroValor
        cboDato.DataSource = lista
        btnAceptar.Text = "Aceptar"
        btnAceptar.DialogResult = DialogResult.OK
        btnAceptar.SetBounds(189, 70, 75, 25)
        btnCancelar.Text = "Cancelar"
        btnCancelar.DialogResult = DialogResult.Cancel
        btnCancelar.SetBounds(270, 70, 75, 25)
        Controls.AddRange(New Control() {lblDato, cboDato, btnAceptar, btnCancelar})
        AcceptButton = btnAceptar
        CancelButton = btnCancelar

        If valorInicial IsNot Nothing AndAlso CStr(valorInicial) <> "" Then
            AddHandler Load, Sub() cboDato.SelectedValue = valorInicial
        End If
    End Sub

    ''' <summary>The value of the item chosen.</summary>
    Public ReadOnly Property Valor As Object
        Get
            Return cboDato.SelectedValue
        End Get
    End Property
End Class
