''' <summary>La sesión del programa: el aspecto con que se muestran sus pantallas.</summary>
Public Class ClsVariablesSesion
    Public Shared ReadOnly Property Instancia As New ClsVariablesSesion
    Public Property ColorFondo As Color = Color.WhiteSmoke
    Public Property ColorEncabezado As Color = Color.SteelBlue
    Public Property ColorTextoEncabezado As Color = Color.White
End Class

Public Class ClsEstilo
    ''' <summary>Aplica a la pantalla el aspecto de la sesión: el fondo y los encabezados de las grillas.</summary>
    Public Shared Sub AplicarEstilo(frm As Form, sesion As ClsVariablesSesion)
        frm.BackColor = sesion.ColorFondo
        AplicarAGrillas(frm, sesion)
    End Sub

    Private Shared Sub AplicarAGrillas(contenedor As Control, sesion As ClsVariablesSesion)
        For Each c As Control In contenedor.Controls
            Dim dgv As DataGridView = TryCast(c, DataGridView)
            If dgv IsNot Nothing Then
                dgv.EnableHeadersVisualStyles = False
                dgv.ColumnHeadersDefaultCellStyle.BackColor = sesion.ColorEncabezado
                dgv.ColumnHeadersDefaultCellStyle.ForeColor = sesion.ColorTextoEncabezado
            End If
            AplicarAGrillas(c, sesion)
        Next
    End Sub
End Class
