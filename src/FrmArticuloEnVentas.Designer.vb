<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmArticuloEnVentas
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlFiltros = New System.Windows.Forms.Panel()
        Me.lblEstado = New System.Windows.Forms.Label()
        Me.btnCargar = New System.Windows.Forms.Button()
        Me.dtpDesde = New System.Windows.Forms.DateTimePicker()
        Me.lblDesde = New System.Windows.Forms.Label()
        Me.rbConciliado = New System.Windows.Forms.RadioButton()
        Me.rbPrueba = New System.Windows.Forms.RadioButton()
        Me.lblCliente = New System.Windows.Forms.Label()
        Me.pnlBuscar = New System.Windows.Forms.Panel()
        Me.btnAgregar = New System.Windows.Forms.Button()
        Me.btnBuscar = New System.Windows.Forms.Button()
        Me.txtBuscar = New System.Windows.Forms.TextBox()
        Me.lblBuscar = New System.Windows.Forms.Label()
        Me.splitListas = New System.Windows.Forms.SplitContainer()
        Me.dgvResultado = New System.Windows.Forms.DataGridView()
        Me.colFactura = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFecha = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIdUnidad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCodigo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDescripcion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPrecio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDisponible = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEstado = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblResumen = New System.Windows.Forms.Label()
        Me.gbxDevolver = New System.Windows.Forms.GroupBox()
        Me.dgvDevolver = New System.Windows.Forms.DataGridView()
        Me.colDevFactura = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevFecha = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevIdUnidad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevCodigo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevDescripcion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevCantidad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevPrecio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevImporte = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlDevolverPie = New System.Windows.Forms.Panel()
        Me.lblTotales = New System.Windows.Forms.Label()
        Me.btnQuitar = New System.Windows.Forms.Button()
        Me.pnlAccionesLista = New System.Windows.Forms.Panel()
        Me.lblAyudaLista = New System.Windows.Forms.Label()
        Me.pnlPie = New System.Windows.Forms.Panel()
        Me.lblProgreso = New System.Windows.Forms.Label()
        Me.pbProgreso = New System.Windows.Forms.ProgressBar()
        Me.btnHacerNC = New System.Windows.Forms.Button()
        Me.btnCerrar = New System.Windows.Forms.Button()
        Me.gbxNC = New System.Windows.Forms.GroupBox()
        Me.dgvNC = New System.Windows.Forms.DataGridView()
        Me.colNCFactura = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNCFecha = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNCUnidades = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNCTotal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNCDeuda = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNCCtaCte = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNCCredito = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblNCAyuda = New System.Windows.Forms.Label()
        Me.btnCambiarFactura = New System.Windows.Forms.Button()
        Me.btnResumen = New System.Windows.Forms.Button()
        Me.gbxNC.SuspendLayout()
        CType(Me.dgvNC, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAccionesLista.SuspendLayout()
        Me.pnlFiltros.SuspendLayout()
        Me.pnlBuscar.SuspendLayout()
        CType(Me.splitListas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitListas.Panel1.SuspendLayout()
        Me.splitListas.Panel2.SuspendLayout()
        Me.splitListas.SuspendLayout()
        CType(Me.dgvResultado, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxDevolver.SuspendLayout()
        CType(Me.dgvDevolver, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDevolverPie.SuspendLayout()
        Me.pnlPie.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlFiltros
        '
        Me.pnlFiltros.Controls.Add(Me.lblEstado)
        Me.pnlFiltros.Controls.Add(Me.btnCargar)
        Me.pnlFiltros.Controls.Add(Me.dtpDesde)
        Me.pnlFiltros.Controls.Add(Me.lblDesde)
        Me.pnlFiltros.Controls.Add(Me.rbConciliado)
        Me.pnlFiltros.Controls.Add(Me.rbPrueba)
        Me.pnlFiltros.Controls.Add(Me.lblCliente)
        Me.pnlFiltros.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlFiltros.Location = New System.Drawing.Point(0, 0)
        Me.pnlFiltros.Name = "pnlFiltros"
        Me.pnlFiltros.Size = New System.Drawing.Size(1084, 64)
        Me.pnlFiltros.TabIndex = 0
        '
        'lblCliente
        '
        Me.lblCliente.AutoSize = True
        Me.lblCliente.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblCliente.Location = New System.Drawing.Point(12, 9)
        Me.lblCliente.Name = "lblCliente"
        Me.lblCliente.Size = New System.Drawing.Size(55, 16)
        Me.lblCliente.TabIndex = 0
        Me.lblCliente.Text = "Cliente:"
        '
        'rbPrueba
        '
        Me.rbPrueba.AutoSize = True
        Me.rbPrueba.Checked = True
        Me.rbPrueba.Location = New System.Drawing.Point(15, 36)
        Me.rbPrueba.Name = "rbPrueba"
        Me.rbPrueba.Size = New System.Drawing.Size(66, 17)
        Me.rbPrueba.TabIndex = 1
        Me.rbPrueba.TabStop = True
        Me.rbPrueba.Text = "PRUEBA"
        Me.rbPrueba.UseVisualStyleBackColor = True
        '
        'rbConciliado
        '
        Me.rbConciliado.AutoSize = True
        Me.rbConciliado.Location = New System.Drawing.Point(95, 36)
        Me.rbConciliado.Name = "rbConciliado"
        Me.rbConciliado.Size = New System.Drawing.Size(97, 17)
        Me.rbConciliado.TabIndex = 2
        Me.rbConciliado.Text = "CONCILIADO"
        Me.rbConciliado.UseVisualStyleBackColor = True
        '
        'lblDesde
        '
        Me.lblDesde.AutoSize = True
        Me.lblDesde.Location = New System.Drawing.Point(215, 38)
        Me.lblDesde.Name = "lblDesde"
        Me.lblDesde.Size = New System.Drawing.Size(93, 13)
        Me.lblDesde.TabIndex = 3
        Me.lblDesde.Text = "Ventas desde el:"
        '
        'dtpDesde
        '
        Me.dtpDesde.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpDesde.Location = New System.Drawing.Point(310, 34)
        Me.dtpDesde.Name = "dtpDesde"
        Me.dtpDesde.Size = New System.Drawing.Size(100, 20)
        Me.dtpDesde.TabIndex = 4
        '
        'btnCargar
        '
        Me.btnCargar.Location = New System.Drawing.Point(425, 32)
        Me.btnCargar.Name = "btnCargar"
        Me.btnCargar.Size = New System.Drawing.Size(110, 24)
        Me.btnCargar.TabIndex = 5
        Me.btnCargar.Text = "Cargar ventas"
        Me.btnCargar.UseVisualStyleBackColor = True
        '
        'lblEstado
        '
        Me.lblEstado.AutoSize = True
        Me.lblEstado.Location = New System.Drawing.Point(550, 38)
        Me.lblEstado.Name = "lblEstado"
        Me.lblEstado.Size = New System.Drawing.Size(0, 13)
        Me.lblEstado.TabIndex = 6
        '
        'pnlBuscar
        '
        Me.pnlBuscar.Controls.Add(Me.btnBuscar)
        Me.pnlBuscar.Controls.Add(Me.txtBuscar)
        Me.pnlBuscar.Controls.Add(Me.lblBuscar)
        Me.pnlBuscar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlBuscar.Location = New System.Drawing.Point(0, 64)
        Me.pnlBuscar.Name = "pnlBuscar"
        Me.pnlBuscar.Size = New System.Drawing.Size(1084, 40)
        Me.pnlBuscar.TabIndex = 1
        '
        'lblBuscar
        '
        Me.lblBuscar.AutoSize = True
        Me.lblBuscar.Location = New System.Drawing.Point(12, 13)
        Me.lblBuscar.Name = "lblBuscar"
        Me.lblBuscar.Size = New System.Drawing.Size(190, 13)
        Me.lblBuscar.TabIndex = 0
        Me.lblBuscar.Text = "Escanear o escribir ID / código / texto:"
        '
        'txtBuscar
        '
        Me.txtBuscar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.txtBuscar.Location = New System.Drawing.Point(215, 9)
        Me.txtBuscar.Name = "txtBuscar"
        Me.txtBuscar.Size = New System.Drawing.Size(250, 22)
        Me.txtBuscar.TabIndex = 1
        '
        'btnBuscar
        '
        Me.btnBuscar.Location = New System.Drawing.Point(475, 8)
        Me.btnBuscar.Name = "btnBuscar"
        Me.btnBuscar.Size = New System.Drawing.Size(80, 24)
        Me.btnBuscar.TabIndex = 2
        Me.btnBuscar.Text = "Buscar"
        Me.btnBuscar.UseVisualStyleBackColor = True
        '
        'btnAgregar
        '
        Me.btnAgregar.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.btnAgregar.Enabled = False
        Me.btnAgregar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnAgregar.ForeColor = System.Drawing.Color.DarkGreen
        Me.btnAgregar.Location = New System.Drawing.Point(8, 5)
        Me.btnAgregar.Name = "btnAgregar"
        Me.btnAgregar.Size = New System.Drawing.Size(380, 30)
        Me.btnAgregar.TabIndex = 0
        Me.btnAgregar.Text = "▼  Agregar a la lista la fila seleccionada"
        Me.btnAgregar.UseVisualStyleBackColor = False
        '
        'btnQuitar
        '
        Me.btnQuitar.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnQuitar.Enabled = False
        Me.btnQuitar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnQuitar.ForeColor = System.Drawing.Color.Firebrick
        Me.btnQuitar.Location = New System.Drawing.Point(398, 5)
        Me.btnQuitar.Name = "btnQuitar"
        Me.btnQuitar.Size = New System.Drawing.Size(380, 30)
        Me.btnQuitar.TabIndex = 1
        Me.btnQuitar.Text = "▲  Quitar de la lista la fila seleccionada (Supr)"
        Me.btnQuitar.UseVisualStyleBackColor = False
        '
        'lblAyudaLista
        '
        Me.lblAyudaLista.AutoSize = True
        Me.lblAyudaLista.ForeColor = System.Drawing.Color.DimGray
        Me.lblAyudaLista.Location = New System.Drawing.Point(790, 13)
        Me.lblAyudaLista.Name = "lblAyudaLista"
        Me.lblAyudaLista.Size = New System.Drawing.Size(250, 13)
        Me.lblAyudaLista.TabIndex = 2
        Me.lblAyudaLista.Text = "Ctrl o Shift + clic para elegir varias líneas a la vez."
        '
        'pnlAccionesLista
        '
        Me.pnlAccionesLista.BackColor = System.Drawing.Color.WhiteSmoke
        Me.pnlAccionesLista.Controls.Add(Me.lblAyudaLista)
        Me.pnlAccionesLista.Controls.Add(Me.btnQuitar)
        Me.pnlAccionesLista.Controls.Add(Me.btnAgregar)
        Me.pnlAccionesLista.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlAccionesLista.Location = New System.Drawing.Point(0, 0)
        Me.pnlAccionesLista.Name = "pnlAccionesLista"
        Me.pnlAccionesLista.Size = New System.Drawing.Size(1084, 40)
        Me.pnlAccionesLista.TabIndex = 0
        '
        'splitListas
        '
        Me.splitListas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitListas.Location = New System.Drawing.Point(0, 104)
        Me.splitListas.Name = "splitListas"
        Me.splitListas.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitListas.Panel1
        '
        Me.splitListas.Panel1.Controls.Add(Me.dgvResultado)
        Me.splitListas.Panel1.Controls.Add(Me.lblResumen)
        '
        'splitListas.Panel2
        '
        Me.splitListas.Panel2.Controls.Add(Me.gbxDevolver)
        Me.splitListas.Panel2.Controls.Add(Me.gbxNC)
        Me.splitListas.Panel2.Controls.Add(Me.pnlAccionesLista)
        Me.splitListas.Size = New System.Drawing.Size(1084, 517)
        Me.splitListas.SplitterDistance = 230
        Me.splitListas.TabIndex = 2
        '
        'dgvResultado
        '
        Me.dgvResultado.AllowUserToAddRows = False
        Me.dgvResultado.AllowUserToDeleteRows = False
        Me.dgvResultado.AllowUserToResizeRows = False
        Me.dgvResultado.AutoGenerateColumns = False
        Me.dgvResultado.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvResultado.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colFactura, Me.colFecha, Me.colIdUnidad, Me.colCodigo, Me.colDescripcion, Me.colPrecio, Me.colDisponible, Me.colEstado})
        Me.dgvResultado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvResultado.Location = New System.Drawing.Point(0, 0)
        Me.dgvResultado.MultiSelect = True
        Me.dgvResultado.Name = "dgvResultado"
        Me.dgvResultado.ReadOnly = True
        Me.dgvResultado.RowHeadersVisible = False
        Me.dgvResultado.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvResultado.Size = New System.Drawing.Size(1084, 228)
        Me.dgvResultado.TabIndex = 0
        '
        'colFactura
        '
        Me.colFactura.DataPropertyName = "FacturaNro"
        Me.colFactura.HeaderText = "Factura"
        Me.colFactura.Name = "colFactura"
        Me.colFactura.ReadOnly = True
        Me.colFactura.Width = 110
        '
        'colFecha
        '
        Me.colFecha.DataPropertyName = "FacturaFecha"
        Me.colFecha.DefaultCellStyle.Format = "d"
        Me.colFecha.HeaderText = "Fecha"
        Me.colFecha.Name = "colFecha"
        Me.colFecha.ReadOnly = True
        Me.colFecha.Width = 80
        '
        'colIdUnidad
        '
        Me.colIdUnidad.DataPropertyName = "IdTexto"
        Me.colIdUnidad.HeaderText = "ID"
        Me.colIdUnidad.Name = "colIdUnidad"
        Me.colIdUnidad.ReadOnly = True
        Me.colIdUnidad.Width = 70
        '
        'colCodigo
        '
        Me.colCodigo.DataPropertyName = "Codigo"
        Me.colCodigo.HeaderText = "Código"
        Me.colCodigo.Name = "colCodigo"
        Me.colCodigo.ReadOnly = True
        Me.colCodigo.Width = 110
        '
        'colDescripcion
        '
        Me.colDescripcion.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDescripcion.DataPropertyName = "Descripcion"
        Me.colDescripcion.HeaderText = "Descripción"
        Me.colDescripcion.Name = "colDescripcion"
        Me.colDescripcion.ReadOnly = True
        '
        'colPrecio
        '
        Me.colPrecio.DataPropertyName = "PrecioUnitario"
        Me.colPrecio.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colPrecio.DefaultCellStyle.Format = "C2"
        Me.colPrecio.HeaderText = "Precio unit."
        Me.colPrecio.Name = "colPrecio"
        Me.colPrecio.ReadOnly = True
        Me.colPrecio.Width = 90
        '
        'colDisponible
        '
        Me.colDisponible.DataPropertyName = "Cantidad"
        Me.colDisponible.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colDisponible.HeaderText = "Cant."
        Me.colDisponible.Name = "colDisponible"
        Me.colDisponible.ReadOnly = True
        Me.colDisponible.Width = 110
        '
        'colEstado
        '
        Me.colEstado.DataPropertyName = "MotivoTexto"
        Me.colEstado.HeaderText = "Estado"
        Me.colEstado.Name = "colEstado"
        Me.colEstado.ReadOnly = True
        Me.colEstado.Width = 260
        '
        'lblResumen
        '
        Me.lblResumen.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblResumen.Location = New System.Drawing.Point(0, 228)
        Me.lblResumen.Name = "lblResumen"
        Me.lblResumen.Padding = New System.Windows.Forms.Padding(8, 4, 0, 0)
        Me.lblResumen.Size = New System.Drawing.Size(1084, 22)
        Me.lblResumen.TabIndex = 1
        '
        'gbxDevolver
        '
        Me.gbxDevolver.Controls.Add(Me.dgvDevolver)
        Me.gbxDevolver.Controls.Add(Me.pnlDevolverPie)
        Me.gbxDevolver.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbxDevolver.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.gbxDevolver.Location = New System.Drawing.Point(0, 0)
        Me.gbxDevolver.Name = "gbxDevolver"
        Me.gbxDevolver.Size = New System.Drawing.Size(1084, 263)
        Me.gbxDevolver.TabIndex = 0
        Me.gbxDevolver.TabStop = False
        Me.gbxDevolver.Text = "Para devolver"
        '
        'dgvDevolver
        '
        Me.dgvDevolver.AllowUserToAddRows = False
        Me.dgvDevolver.AllowUserToDeleteRows = False
        Me.dgvDevolver.AllowUserToResizeRows = False
        Me.dgvDevolver.AutoGenerateColumns = False
        Me.dgvDevolver.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDevolver.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colDevFactura, Me.colDevFecha, Me.colDevIdUnidad, Me.colDevCodigo, Me.colDevDescripcion, Me.colDevCantidad, Me.colDevPrecio, Me.colDevImporte})
        Me.dgvDevolver.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvDevolver.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnKeystrokeOrF2
        Me.dgvDevolver.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.dgvDevolver.Location = New System.Drawing.Point(3, 16)
        Me.dgvDevolver.Name = "dgvDevolver"
        Me.dgvDevolver.ReadOnly = False
        Me.dgvDevolver.RowHeadersVisible = False
        Me.dgvDevolver.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvDevolver.Size = New System.Drawing.Size(1078, 210)
        Me.dgvDevolver.TabIndex = 0
        '
        'colDevFactura
        '
        Me.colDevFactura.DataPropertyName = "FacturaNro"
        Me.colDevFactura.HeaderText = "Factura"
        Me.colDevFactura.Name = "colDevFactura"
        Me.colDevFactura.ReadOnly = True
        Me.colDevFactura.Width = 110
        '
        'colDevFecha
        '
        Me.colDevFecha.DataPropertyName = "FacturaFecha"
        Me.colDevFecha.DefaultCellStyle.Format = "d"
        Me.colDevFecha.HeaderText = "Fecha"
        Me.colDevFecha.Name = "colDevFecha"
        Me.colDevFecha.ReadOnly = True
        Me.colDevFecha.Width = 80
        '
        'colDevIdUnidad
        '
        Me.colDevIdUnidad.DataPropertyName = "IdTexto"
        Me.colDevIdUnidad.HeaderText = "ID"
        Me.colDevIdUnidad.Name = "colDevIdUnidad"
        Me.colDevIdUnidad.ReadOnly = True
        Me.colDevIdUnidad.Width = 70
        '
        'colDevCodigo
        '
        Me.colDevCodigo.DataPropertyName = "Codigo"
        Me.colDevCodigo.HeaderText = "Código"
        Me.colDevCodigo.Name = "colDevCodigo"
        Me.colDevCodigo.ReadOnly = True
        Me.colDevCodigo.Width = 110
        '
        'colDevDescripcion
        '
        Me.colDevDescripcion.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDevDescripcion.DataPropertyName = "Descripcion"
        Me.colDevDescripcion.HeaderText = "Descripción"
        Me.colDevDescripcion.Name = "colDevDescripcion"
        Me.colDevDescripcion.ReadOnly = True
        '
        'colDevCantidad
        '
        Me.colDevCantidad.DataPropertyName = "CantidadADevolver"
        Me.colDevCantidad.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colDevCantidad.DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
        Me.colDevCantidad.HeaderText = "Cant."
        Me.colDevCantidad.Name = "colDevCantidad"
        Me.colDevCantidad.ToolTipText = "Cantidad a devolver. Se puede cambiar cuando la línea tiene varias unidades."
        Me.colDevCantidad.Width = 50
        '
        'colDevPrecio
        '
        Me.colDevPrecio.DataPropertyName = "PrecioUnitario"
        Me.colDevPrecio.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colDevPrecio.DefaultCellStyle.Format = "C2"
        Me.colDevPrecio.HeaderText = "Precio unit."
        Me.colDevPrecio.Name = "colDevPrecio"
        Me.colDevPrecio.ReadOnly = True
        Me.colDevPrecio.Width = 90
        '
        'colDevImporte
        '
        Me.colDevImporte.DataPropertyName = "ImporteADevolver"
        Me.colDevImporte.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colDevImporte.DefaultCellStyle.Format = "C2"
        Me.colDevImporte.HeaderText = "Importe"
        Me.colDevImporte.Name = "colDevImporte"
        Me.colDevImporte.ReadOnly = True
        Me.colDevImporte.Width = 95
        '
        'pnlDevolverPie
        '
        Me.pnlDevolverPie.Controls.Add(Me.lblTotales)
        Me.pnlDevolverPie.Controls.Add(Me.btnCambiarFactura)
        Me.pnlDevolverPie.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlDevolverPie.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.pnlDevolverPie.Location = New System.Drawing.Point(3, 226)
        Me.pnlDevolverPie.Name = "pnlDevolverPie"
        Me.pnlDevolverPie.Size = New System.Drawing.Size(1078, 34)
        Me.pnlDevolverPie.TabIndex = 1
        '
        'lblTotales
        '
        Me.lblTotales.AutoSize = True
        Me.lblTotales.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblTotales.Location = New System.Drawing.Point(6, 10)
        Me.lblTotales.Name = "lblTotales"
        Me.lblTotales.Size = New System.Drawing.Size(0, 15)
        Me.lblTotales.TabIndex = 1
        '
        'btnCambiarFactura
        '
        Me.btnCambiarFactura.BackColor = System.Drawing.Color.LightSteelBlue
        Me.btnCambiarFactura.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnCambiarFactura.Enabled = False
        Me.btnCambiarFactura.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.btnCambiarFactura.Location = New System.Drawing.Point(858, 0)
        Me.btnCambiarFactura.Name = "btnCambiarFactura"
        Me.btnCambiarFactura.Size = New System.Drawing.Size(220, 34)
        Me.btnCambiarFactura.TabIndex = 2
        Me.btnCambiarFactura.Text = "⇄  Pasar a otra factura..."
        Me.btnCambiarFactura.UseVisualStyleBackColor = False
        '
        'gbxNC
        '
        Me.gbxNC.Controls.Add(Me.dgvNC)
        Me.gbxNC.Controls.Add(Me.lblNCAyuda)
        Me.gbxNC.Dock = System.Windows.Forms.DockStyle.Right
        Me.gbxNC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.gbxNC.Location = New System.Drawing.Point(614, 40)
        Me.gbxNC.Name = "gbxNC"
        Me.gbxNC.Size = New System.Drawing.Size(470, 223)
        Me.gbxNC.TabIndex = 2
        Me.gbxNC.TabStop = False
        Me.gbxNC.Text = "NC a generar"
        '
        'dgvNC
        '
        Me.dgvNC.AllowUserToAddRows = False
        Me.dgvNC.AllowUserToDeleteRows = False
        Me.dgvNC.AllowUserToResizeRows = False
        Me.dgvNC.AutoGenerateColumns = False
        Me.dgvNC.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvNC.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colNCFactura, Me.colNCFecha, Me.colNCUnidades, Me.colNCTotal, Me.colNCDeuda, Me.colNCCtaCte, Me.colNCCredito})
        Me.dgvNC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvNC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.dgvNC.Location = New System.Drawing.Point(3, 16)
        Me.dgvNC.MultiSelect = False
        Me.dgvNC.Name = "dgvNC"
        Me.dgvNC.ReadOnly = True
        Me.dgvNC.RowHeadersVisible = False
        Me.dgvNC.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvNC.Size = New System.Drawing.Size(464, 170)
        Me.dgvNC.TabIndex = 0
        '
        'colNCFactura
        '
        Me.colNCFactura.DataPropertyName = "FacturaNro"
        Me.colNCFactura.HeaderText = "Factura"
        Me.colNCFactura.Name = "colNCFactura"
        Me.colNCFactura.ReadOnly = True
        Me.colNCFactura.Width = 95
        '
        'colNCFecha
        '
        Me.colNCFecha.DataPropertyName = "FacturaFecha"
        Me.colNCFecha.DefaultCellStyle.Format = "d"
        Me.colNCFecha.HeaderText = "Fecha"
        Me.colNCFecha.Name = "colNCFecha"
        Me.colNCFecha.ReadOnly = True
        Me.colNCFecha.Width = 68
        '
        'colNCUnidades
        '
        Me.colNCUnidades.DataPropertyName = "Unidades"
        Me.colNCUnidades.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colNCUnidades.HeaderText = "Unid."
        Me.colNCUnidades.Name = "colNCUnidades"
        Me.colNCUnidades.ReadOnly = True
        Me.colNCUnidades.Width = 40
        '
        'colNCTotal
        '
        Me.colNCTotal.DataPropertyName = "Total"
        Me.colNCTotal.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNCTotal.DefaultCellStyle.Format = "C2"
        Me.colNCTotal.HeaderText = "Total NC"
        Me.colNCTotal.Name = "colNCTotal"
        Me.colNCTotal.ReadOnly = True
        Me.colNCTotal.Width = 70
        '
        'colNCDeuda
        '
        Me.colNCDeuda.DataPropertyName = "Deuda"
        Me.colNCDeuda.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNCDeuda.DefaultCellStyle.Format = "C2"
        Me.colNCDeuda.HeaderText = "Debe la factura"
        Me.colNCDeuda.Name = "colNCDeuda"
        Me.colNCDeuda.ReadOnly = True
        Me.colNCDeuda.ToolTipText = "Saldo en cuenta corriente de la factura antes de la NC."
        Me.colNCDeuda.Width = 70
        '
        'colNCCtaCte
        '
        Me.colNCCtaCte.DataPropertyName = "ACtaCte"
        Me.colNCCtaCte.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNCCtaCte.DefaultCellStyle.Format = "C2"
        Me.colNCCtaCte.HeaderText = "Baja deuda"
        Me.colNCCtaCte.Name = "colNCCtaCte"
        Me.colNCCtaCte.ReadOnly = True
        Me.colNCCtaCte.ToolTipText = "Parte de la NC que baja la deuda de esa factura en cuenta corriente."
        Me.colNCCtaCte.Width = 70
        '
        'colNCCredito
        '
        Me.colNCCredito.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colNCCredito.DataPropertyName = "ACredito"
        Me.colNCCredito.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNCCredito.DefaultCellStyle.Format = "C2"
        Me.colNCCredito.HeaderText = "Crédito a favor"
        Me.colNCCredito.Name = "colNCCredito"
        Me.colNCCredito.ReadOnly = True
        Me.colNCCredito.ToolTipText = "Parte de la NC que queda como crédito a favor del cliente."
        '
        'lblNCAyuda
        '
        Me.lblNCAyuda.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblNCAyuda.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Italic)
        Me.lblNCAyuda.ForeColor = System.Drawing.Color.DimGray
        Me.lblNCAyuda.Location = New System.Drawing.Point(3, 186)
        Me.lblNCAyuda.Name = "lblNCAyuda"
        Me.lblNCAyuda.Size = New System.Drawing.Size(464, 34)
        Me.lblNCAyuda.TabIndex = 1
        Me.lblNCAyuda.Text = "Estimado con el precio y la bonificación de cada factura. Los intereses y la prom" & _
    "oción de factura los calcula cada NC al abrirse. Clic en una NC para ver sus art" & _
    "ículos en la lista."
        '
        'pbProgreso
        '
        Me.pbProgreso.Location = New System.Drawing.Point(12, 13)
        Me.pbProgreso.Name = "pbProgreso"
        Me.pbProgreso.Size = New System.Drawing.Size(260, 18)
        Me.pbProgreso.TabIndex = 2
        Me.pbProgreso.Visible = False
        '
        'lblProgreso
        '
        Me.lblProgreso.AutoSize = True
        Me.lblProgreso.Location = New System.Drawing.Point(282, 16)
        Me.lblProgreso.Name = "lblProgreso"
        Me.lblProgreso.Size = New System.Drawing.Size(0, 13)
        Me.lblProgreso.TabIndex = 3
        '
        'pnlPie
        '
        Me.pnlPie.Controls.Add(Me.lblProgreso)
        Me.pnlPie.Controls.Add(Me.pbProgreso)
        Me.pnlPie.Controls.Add(Me.btnResumen)
        Me.pnlPie.Controls.Add(Me.btnHacerNC)
        Me.pnlPie.Controls.Add(Me.btnCerrar)
        Me.pnlPie.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlPie.Location = New System.Drawing.Point(0, 621)
        Me.pnlPie.Name = "pnlPie"
        Me.pnlPie.Size = New System.Drawing.Size(1084, 44)
        Me.pnlPie.TabIndex = 3
        '
        'btnHacerNC
        '
        Me.btnHacerNC.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnHacerNC.Enabled = False
        Me.btnHacerNC.Location = New System.Drawing.Point(772, 9)
        Me.btnHacerNC.Name = "btnHacerNC"
        Me.btnHacerNC.Size = New System.Drawing.Size(210, 26)
        Me.btnHacerNC.TabIndex = 0
        Me.btnHacerNC.Text = "Hacer NC"
        Me.btnHacerNC.UseVisualStyleBackColor = True
        '
        'btnResumen
        '
        Me.btnResumen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnResumen.Enabled = False
        Me.btnResumen.Location = New System.Drawing.Point(572, 9)
        Me.btnResumen.Name = "btnResumen"
        Me.btnResumen.Size = New System.Drawing.Size(190, 26)
        Me.btnResumen.TabIndex = 4
        Me.btnResumen.Text = "Ver resumen para el cliente (PDF)"
        Me.btnResumen.UseVisualStyleBackColor = True
        '
        'btnCerrar
        '
        Me.btnCerrar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCerrar.Location = New System.Drawing.Point(992, 9)
        Me.btnCerrar.Name = "btnCerrar"
        Me.btnCerrar.Size = New System.Drawing.Size(80, 26)
        Me.btnCerrar.TabIndex = 1
        Me.btnCerrar.Text = "Cerrar"
        Me.btnCerrar.UseVisualStyleBackColor = True
        '
        'FrmArticuloEnVentas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCerrar
        Me.ClientSize = New System.Drawing.Size(1084, 665)
        Me.Controls.Add(Me.splitListas)
        Me.Controls.Add(Me.pnlPie)
        Me.Controls.Add(Me.pnlBuscar)
        Me.Controls.Add(Me.pnlFiltros)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(900, 500)
        Me.Name = "FrmArticuloEnVentas"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Devolución: buscar artículos en las ventas del cliente"
        Me.pnlFiltros.ResumeLayout(False)
        Me.pnlFiltros.PerformLayout()
        Me.pnlBuscar.ResumeLayout(False)
        Me.pnlBuscar.PerformLayout()
        Me.splitListas.Panel1.ResumeLayout(False)
        Me.splitListas.Panel2.ResumeLayout(False)
        CType(Me.splitListas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitListas.ResumeLayout(False)
        CType(Me.dgvResultado, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxDevolver.ResumeLayout(False)
        Me.gbxDevolver.PerformLayout()
        CType(Me.dgvDevolver, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxNC.ResumeLayout(False)
        Me.gbxNC.PerformLayout()
        CType(Me.dgvNC, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDevolverPie.ResumeLayout(False)
        Me.pnlDevolverPie.PerformLayout()
        Me.pnlAccionesLista.ResumeLayout(False)
        Me.pnlAccionesLista.PerformLayout()
        Me.pnlPie.ResumeLayout(False)
        Me.pnlPie.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlFiltros As Panel
    Friend WithEvents lblCliente As Label
    Friend WithEvents rbPrueba As RadioButton
    Friend WithEvents rbConciliado As RadioButton
    Friend WithEvents lblDesde As Label
    Friend WithEvents dtpDesde As DateTimePicker
    Friend WithEvents btnCargar As Button
    Friend WithEvents lblEstado As Label
    Friend WithEvents pnlBuscar As Panel
    Friend WithEvents lblBuscar As Label
    Friend WithEvents txtBuscar As TextBox
    Friend WithEvents btnBuscar As Button
    Friend WithEvents btnAgregar As Button
    Friend WithEvents splitListas As SplitContainer
    Friend WithEvents dgvResultado As DataGridView
    Friend WithEvents colFactura As DataGridViewTextBoxColumn
    Friend WithEvents colFecha As DataGridViewTextBoxColumn
    Friend WithEvents colIdUnidad As DataGridViewTextBoxColumn
    Friend WithEvents colCodigo As DataGridViewTextBoxColumn
    Friend WithEvents colDescripcion As DataGridViewTextBoxColumn
    Friend WithEvents colPrecio As DataGridViewTextBoxColumn
    Friend WithEvents colDisponible As DataGridViewTextBoxColumn
    Friend WithEvents colEstado As DataGridViewTextBoxColumn
    Friend WithEvents lblResumen As Label
    Friend WithEvents gbxDevolver As GroupBox
    Friend WithEvents dgvDevolver As DataGridView
    Friend WithEvents colDevFactura As DataGridViewTextBoxColumn
    Friend WithEvents colDevFecha As DataGridViewTextBoxColumn
    Friend WithEvents colDevIdUnidad As DataGridViewTextBoxColumn
    Friend WithEvents colDevCodigo As DataGridViewTextBoxColumn
    Friend WithEvents colDevDescripcion As DataGridViewTextBoxColumn
    Friend WithEvents colDevCantidad As DataGridViewTextBoxColumn
    Friend WithEvents colDevPrecio As DataGridViewTextBoxColumn
    Friend WithEvents colDevImporte As DataGridViewTextBoxColumn
    Friend WithEvents pnlAccionesLista As Panel
    Friend WithEvents lblAyudaLista As Label
    Friend WithEvents pbProgreso As ProgressBar
    Friend WithEvents lblProgreso As Label
    Friend WithEvents pnlDevolverPie As Panel
    Friend WithEvents lblTotales As Label
    Friend WithEvents btnQuitar As Button
    Friend WithEvents pnlPie As Panel
    Friend WithEvents btnHacerNC As Button
    Friend WithEvents btnCerrar As Button
    Friend WithEvents gbxNC As GroupBox
    Friend WithEvents dgvNC As DataGridView
    Friend WithEvents colNCFactura As DataGridViewTextBoxColumn
    Friend WithEvents colNCFecha As DataGridViewTextBoxColumn
    Friend WithEvents colNCUnidades As DataGridViewTextBoxColumn
    Friend WithEvents colNCTotal As DataGridViewTextBoxColumn
    Friend WithEvents colNCDeuda As DataGridViewTextBoxColumn
    Friend WithEvents colNCCtaCte As DataGridViewTextBoxColumn
    Friend WithEvents colNCCredito As DataGridViewTextBoxColumn
    Friend WithEvents lblNCAyuda As Label
    Friend WithEvents btnCambiarFactura As Button
    Friend WithEvents btnResumen As Button
End Class
