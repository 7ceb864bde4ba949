''' <summary>
''' Pide un valor. Tipo "I": un número entero de 0 al máximo; otro valor no se acepta y el
''' cuadro sigue abierto. Con Aceptar el valor queda en Tag y cierra con OK.
''' </summary>
Public Class FrmIngresar
    Inherits Form

    Private ReadOnly txtValor As New TextBox With {.Location = New Point(12, 72), .Width = 356}
    Private ReadOnly lblError As New Label With {.Location = New Point(12, 98), .Size = New Size(356, 18), .ForeColor = Color.Firebrick}
    Private ReadOnly tipo As Char
    Private ReadOnly maximo As Decimal
    Private ReadOnly obligatorio As Boolean

    ''' <param name="obligatorio">Si es falso, vacío vale 0.</param>
    ''' <param name="ocultarTexto">Muestra puntos en vez de lo que se escribe.</param>
    Public Sub New(mensaje As String, titulo As String, valorInicial As String, tipo As Char, maximo As Decimal, obligatorio As Boolean, ocultarTexto As Boolean)
        Me.tipo = tipo
        Me.maximo = maximo
        Me.obligatorio = obligatorio
        Text = titulo
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(380, 156)
        txtValor.Text = valorInicial
        txtValor.UseSystemPasswordChar = ocultarTexto
        Dim btnAceptar As New Button With {.Text = "Aceptar", .Location = New Point(206, 122)}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(293, 122), .DialogResult = DialogResult.Cancel}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.AddRange(New Control() {New Label With {.Text = mensaje, .Location = New Point(12, 9), .Size = New Size(356, 58)}, txtValor, lblError, btnAceptar, btnCancelar})
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        Dim texto As String = txtValor.Text.Trim()
        If texto = "" AndAlso Not obligatorio Then texto = "0"
        Dim valor As Integer
        If tipo = "I"c Then
            If Not Integer.TryParse(texto, valor) OrElse valor < 0 OrElse valor > maximo Then
                lblError.Text = String.Format("Un número entero de 0 a {0}.", maximo)
                txtValor.SelectAll()
                txtValor.Focus()
                Return
            End If
            Tag = valor
        Else
            Tag = texto
        End If
        DialogResult = DialogResult.OK
    End Sub
End Class
