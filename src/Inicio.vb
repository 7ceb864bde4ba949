''' <summary>
''' Arranque: abre la base de la configuración (cadena "base" de base.exe.config) y la
''' pantalla de devoluciones del cliente de los argumentos: base.exe ID [PRUEBA|CONCILIADO].
''' Al cerrarla escribe cuántas NC se guardaron.
''' </summary>
Module Inicio
    Sub Main(args As String())
        modEntities.ClsMain.Conectar(ConfigurationManager.ConnectionStrings("base").ConnectionString)
        Dim cli As modEntities.cliente = modEntities.cliente.GetById(CInt(args(0)))
        Dim conciliado As Boolean = args.Length > 1 AndAlso args(1).ToUpper() = "CONCILIADO"
        Application.EnableVisualStyles()
        Dim frm As New FrmArticuloEnVentas(cli, conciliado)
        frm.AbrirNotaCredito = AddressOf FrmFacturaCliente.AbrirNotaCredito
        frm.ShowDialog()
        Console.WriteLine(frm.NotasCreditoGuardadas)
    End Sub
End Module
