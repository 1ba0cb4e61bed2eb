Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Menu
Imports Model

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each field in this block is public and starts at its type's default until other code assigns
    ''' it: False for the Boolean, 0 for the numbers, and Nothing for the strings, connections,
    ''' readers and commands.
    ''' </summary>
    Public LeuKit As Boolean
    ''' <summary>
    ''' An open OleDbDataReader keeps its connection busy, so this reader must be closed before
    ''' another command runs on the same connection.
    ''' </summary>
    Public MyDr As OleDbDataReader
    Public ConexaoWpedidos As OleDbConnection
    Public ConexaoMovto As OleDbConnection
    Public ConexaoReceber As OleDbConnection
    Public ConexaoIbge As OleDbConnection
    Public ConexaoImposto As OleDbConnection
    Public ConexaoKit As OleDbConnection
    Public connectionString As String
    Public connectionStringWPedidos As String
    Public connectionStringWPedidosStatus As String
    Public connectionStringMovto As String
    Public ConnectionStringIbge As String
    Public ConnectionStringCEST As String
    Public ConnectionStringImposto As String
    Public ConnectionstringLojComm As String
    Public ConexaoLojComm As OleDbConnection
    Public MydrLojcomm As OleDbDataReader
    Public cmd2 As OleDbCommand
    Public cmd3 As OleDbCommand
    Public cmd4 As OleDbCommand
    Public ws_FormaPagto As Integer
    Public ws_StatusSite As Integer
    Public ws_CódigoCliente As Integer
    ''' <summary>
    ''' Unlike the Decimal totals that follow, the order total is held as a String, so arithmetic on
    ''' it needs a conversion first.
    ''' </summary>
    Public ws_TotalDoPedido As String
    Public ws_TotalItensDoPedido As Decimal
    Public ws_QteItens As Decimal
    ''' <summary>
    ''' Field initializers run when the form is constructed, before InitializeComponent. No
    ''' separator is added, so App_Path() must return a path that already ends with one.
    ''' </summary>
    Public VF_Inifile As String = App_Path() & "pedidos.ini"
    Public ws_ibge As String
    Public ws_fim As String
    ''' <summary>
    ''' These counters are Double, so they hold whole counts exactly up to 2^53.
    ''' </summary>
    Public ws_contador As Double
    Public ws_contaerros As Double
    Public Registros As Double
    Public ws_Preço As Decimal
    Public ws_CódigoAlterado As String
    Public ws_PreçoInicio As String
    Public ws_PreçoTérmino As String

    Public Tributo As Decimal
    Public TributoST As Decimal
    Public CódigoProduto As String
    Public EstoqueSM As String
    Public MinimoSM As String

    ''' <summary>
    ''' pedidoBll and ItensDoPedido are two separate BLL.PedidoSite instances, so any state one
    ''' holds is not seen through the other.
    ''' </summary>
    Dim pedidoBll As New BLL.PedidoSite
    Dim PedidoModel As New Model.Pedido

    Dim OMovimento As New BLL.BLL.Movimento
    ''' <summary>
    ''' The list starts empty and is private, so only code in this form can add Model.Movimento
    ''' items to it.
    ''' </summary>
    Private ListaMovimento As New List(Of Model.Movimento)

    Dim ClienteBll As New BLL.BLL.cliente
    Dim ClienteModel As New Model.Clientes

    Dim ItensDoPedido As New BLL.PedidoSite
    Dim ItensDoPedidoModel As New Model.ItensDoPedido

    ''' <summary>
    ''' This proxy is created with the form, before InitializeComponent runs.
    ''' </summary>
    Dim OctopusServer As New Global.PedidoSiteServer.PedidoSite.OctopusWs2.OctopusWs2

    ''' <summary>
    ''' InitializeComponent must run first, because every WithEvents control is Nothing until it
    ''' does.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Dispose still runs if disposing the components
        ' throws.
        Try
            ' Only dispose managed components when disposing is True. On the finalizer path
            ' (False) they must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                ' The container holds Timer1, Timer2, Timer3, ImageList1, ToolTip1 and both
                ' context menus, which were created with Me.components, so this one call disposes
                ' all of them.
                components.Dispose()
            End If
        Finally
            ' Form.Dispose disposes the child controls in Controls, which covers the grid, the
            ' text box, the label, the buttons and the tool strip.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PedidoSiteServer))
        Me.DataGridView1 = New System.Windows.Forms.DataGridView
        Me.PróximoPedido = New System.Windows.Forms.Label
        Me.mensagens = New System.Windows.Forms.TextBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MonitorarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MonitoratToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.Monitorar = New System.Windows.Forms.ToolStripButton
        Me.Reativar = New System.Windows.Forms.ToolStripButton
        Me.Parar = New System.Windows.Forms.ToolStripButton
        Me.Pausar = New System.Windows.Forms.ToolStripButton
        Me.Verificarpagos = New System.Windows.Forms.ToolStripButton
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar
        Me.Reg = New System.Windows.Forms.ToolStripLabel
        Me.AtualizarPreçosGeral = New System.Windows.Forms.ToolStripButton
        Me.Atualizar = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel
        Me.PausarLoja1 = New System.Windows.Forms.ToolStripButton
        Me.PedidoLojComm = New System.Windows.Forms.ToolStripTextBox
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel
        Me.PausarLoja2 = New System.Windows.Forms.ToolStripButton
        Me.PedidoLoja2 = New System.Windows.Forms.ToolStripTextBox
        Me.AtualizarLojComm = New System.Windows.Forms.ToolStripButton
        Me.ExcluirPedido = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.Sair = New System.Windows.Forms.ToolStripButton
        Me.Imprimir = New System.Windows.Forms.CheckBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Button4 = New System.Windows.Forms.Button
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(-3, 37)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.RowTemplate.Height = 30
        Me.DataGridView1.Size = New System.Drawing.Size(1220, 437)
        Me.DataGridView1.TabIndex = 0
        '
        'PróximoPedido
        '
        Me.PróximoPedido.AutoSize = True
        Me.PróximoPedido.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PróximoPedido.Location = New System.Drawing.Point(1076, 9)
        Me.PróximoPedido.Name = "PróximoPedido"
        Me.PróximoPedido.Size = New System.Drawing.Size(0, 24)
        Me.PróximoPedido.TabIndex = 5
        Me.PróximoPedido.Visible = False
        '
        'mensagens
        '
        Me.mensagens.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mensagens.Location = New System.Drawing.Point(-3, 480)
        Me.mensagens.Multiline = True
        Me.mensagens.Name = "mensagens"
        Me.mensagens.ReadOnly = True
        Me.mensagens.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.mensagens.Size = New System.Drawing.Size(1220, 186)
        Me.mensagens.TabIndex = 7
        '
        'Timer1
        '
        Me.Timer1.Interval = 5000
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "CHECKMRK2.ico")
        Me.ImageList1.Images.SetKeyName(1, "NETHOOD.ICO")
        Me.ImageList1.Images.SetKeyName(2, "sair.ico")
        Me.ImageList1.Images.SetKeyName(3, "User2.ico")
        Me.ImageList1.Images.SetKeyName(4, "Impressora.ico")
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MonitorarToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(128, 26)
        '
        'MonitorarToolStripMenuItem
        '
        Me.MonitorarToolStripMenuItem.Name = "MonitorarToolStripMenuItem"
        Me.MonitorarToolStripMenuItem.Size = New System.Drawing.Size(127, 22)
        Me.MonitorarToolStripMenuItem.Text = "Monitorar"
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MonitoratToolStripMenuItem})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(128, 26)
        '
        'MonitoratToolStripMenuItem
        '
        Me.MonitoratToolStripMenuItem.Name = "MonitoratToolStripMenuItem"
        Me.MonitoratToolStripMenuItem.Size = New System.Drawing.Size(127, 22)
        Me.MonitoratToolStripMenuItem.Text = "Monitorar"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Monitorar, Me.Reativar, Me.Parar, Me.Pausar, Me.Verificarpagos, Me.ToolStripProgressBar1, Me.Reg, Me.AtualizarPreçosGeral, Me.Atualizar, Me.ToolStripSeparator1, Me.ToolStripLabel1, Me.PausarLoja1, Me.PedidoLojComm, Me.ToolStripLabel2, Me.PausarLoja2, Me.PedidoLoja2, Me.AtualizarLojComm, Me.ExcluirPedido, Me.ToolStripSeparator2, Me.Sair})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1235, 25)
        Me.ToolStrip1.TabIndex = 13
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'Monitorar
        '
        Me.Monitorar.Image = CType(resources.GetObject("Monitorar.Image"), System.Drawing.Image)
        Me.Monitorar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Monitorar.Name = "Monitorar"
        Me.Monitorar.Size = New System.Drawing.Size(80, 22)
        Me.Monitorar.Text = "Monitorar"
        Me.Monitorar.ToolTipText = "Iniciar Monitoramento"
        '
        'Reativar
        '
        Me.Reativar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Reativar.Image = CType(resources.GetObject("Reativar.Image"), System.Drawing.Image)
        Me.Reativar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Reativar.Name = "Reativar"
        Me.Reativar.Size = New System.Drawing.Size(23, 22)
        Me.Reativar.Text = "Reativar"
        Me.Reativar.ToolTipText = "Reativar Monitoramento"
        '
        'Parar
        '
        Me.Parar.Image = CType(resources.GetObject("Parar.Image"), System.Drawing.Image)
        Me.Parar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Parar.Name = "Parar"
        Me.Parar.Size = New System.Drawing.Size(23, 22)
        Me.Parar.ToolTipText = "Parar Monitoramento"
        '
        'Pausar
        '
        Me.Pausar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Pausar.Image = CType(resources.GetObject("Pausar.Image"), System.Drawing.Image)
        Me.Pausar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Pausar.Name = "Pausar"
        Me.Pausar.Size = New System.Drawing.Size(23, 22)
        Me.Pausar.Text = "Pausar por  30 Minutos"
        '
        'Verificarpagos
        '
        Me.Verificarpagos.Image = CType(resources.GetObject("Verificarpagos.Image"), System.Drawing.Image)
        Me.Verificarpagos.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Verificarpagos.Name = "Verificarpagos"
        Me.Verificarpagos.Size = New System.Drawing.Size(104, 22)
        Me.Verificarpagos.Text = "Verificar Pagos"
        Me.Verificarpagos.ToolTipText = "Verificar Pedidos Pagos"
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(100, 22)
        Me.ToolStripProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        '
        'Reg
        '
        Me.Reg.Name = "Reg"
        Me.Reg.Size = New System.Drawing.Size(27, 22)
        Me.Reg.Text = "Reg"
        Me.Reg.Visible = False
        '
        'AtualizarPreçosGeral
        '
        Me.AtualizarPreçosGeral.Image = CType(resources.GetObject("AtualizarPreçosGeral.Image"), System.Drawing.Image)
        Me.AtualizarPreçosGeral.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AtualizarPreçosGeral.Name = "AtualizarPreçosGeral"
        Me.AtualizarPreçosGeral.Size = New System.Drawing.Size(111, 22)
        Me.AtualizarPreçosGeral.Text = "Atualizar Preços"
        '
        'Atualizar
        '
        Me.Atualizar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Atualizar.Image = CType(resources.GetObject("Atualizar.Image"), System.Drawing.Image)
        Me.Atualizar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Atualizar.Name = "Atualizar"
        Me.Atualizar.Size = New System.Drawing.Size(23, 22)
        Me.Atualizar.Text = "Atualizar Grid"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(60, 22)
        Me.ToolStripLabel1.Text = "LojComm"
        '
        'PausarLoja1
        '
        Me.PausarLoja1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PausarLoja1.Image = CType(resources.GetObject("PausarLoja1.Image"), System.Drawing.Image)
        Me.PausarLoja1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PausarLoja1.Name = "PausarLoja1"
        Me.PausarLoja1.Size = New System.Drawing.Size(23, 22)
        Me.PausarLoja1.Text = "Pausar Loja1"
        '
        'PedidoLojComm
        '
        Me.PedidoLojComm.Name = "PedidoLojComm"
        Me.PedidoLojComm.Size = New System.Drawing.Size(80, 25)
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        Me.ToolStripLabel2.Size = New System.Drawing.Size(35, 22)
        Me.ToolStripLabel2.Text = "Loja2"
        Me.ToolStripLabel2.Visible = False
        '
        'PausarLoja2
        '
        Me.PausarLoja2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PausarLoja2.Image = CType(resources.GetObject("PausarLoja2.Image"), System.Drawing.Image)
        Me.PausarLoja2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PausarLoja2.Name = "PausarLoja2"
        Me.PausarLoja2.Size = New System.Drawing.Size(23, 22)
        Me.PausarLoja2.Text = "Pausar Loja2"
        Me.PausarLoja2.Visible = False
        '
        'PedidoLoja2
        '
        Me.PedidoLoja2.Name = "PedidoLoja2"
        Me.PedidoLoja2.Size = New System.Drawing.Size(100, 25)
        Me.PedidoLoja2.Visible = False
        '
        'AtualizarLojComm
        '
        Me.AtualizarLojComm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AtualizarLojComm.Image = CType(resources.GetObject("AtualizarLojComm.Image"), System.Drawing.Image)
        Me.AtualizarLojComm.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AtualizarLojComm.Name = "AtualizarLojComm"
        Me.AtualizarLojComm.Size = New System.Drawing.Size(23, 22)
        Me.AtualizarLojComm.Tag = "AtualizarLojComm"
        Me.AtualizarLojComm.Text = "ToolStripButton2"
        Me.AtualizarLojComm.ToolTipText = "Atualizar Status LojComm"
        '
        'ExcluirPedido
        '
        Me.ExcluirPedido.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ExcluirPedido.Image = CType(resources.GetObject("ExcluirPedido.Image"), System.Drawing.Image)
        Me.ExcluirPedido.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ExcluirPedido.Name = "ExcluirPedido"
        Me.ExcluirPedido.Size = New System.Drawing.Size(23, 22)
        Me.ExcluirPedido.Tag = "ExcluirPedido"
        Me.ExcluirPedido.Text = "ToolStripButton3"
        Me.ExcluirPedido.ToolTipText = "Excluir Pedido Lojcomm"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'Sair
        '
        Me.Sair.Image = CType(resources.GetObject("Sair.Image"), System.Drawing.Image)
        Me.Sair.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Sair.Name = "Sair"
        Me.Sair.Size = New System.Drawing.Size(46, 22)
        Me.Sair.Text = "Sair"
        '
        'Imprimir
        '
        Me.Imprimir.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Imprimir.AutoSize = True
        Me.Imprimir.Location = New System.Drawing.Point(1156, 8)
        Me.Imprimir.Name = "Imprimir"
        Me.Imprimir.Size = New System.Drawing.Size(61, 17)
        Me.Imprimir.TabIndex = 14
        Me.Imprimir.Text = "Imprimir"
        Me.Imprimir.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button4.ImageKey = "Impressora.ico"
        Me.Button4.ImageList = Me.ImageList1
        Me.Button4.Location = New System.Drawing.Point(987, 2)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(112, 31)
        Me.Button4.TabIndex = 9
        Me.Button4.Text = "&Imprimir"
        Me.Button4.UseVisualStyleBackColor = True
        Me.Button4.Visible = False
        '
        'Timer2
        '
        Me.Timer2.Interval = 1200000
        '
        'Timer3
        '
        Me.Timer3.Interval = 1800000
        '
        'PedidoSiteServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1235, 670)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.mensagens)
        Me.Controls.Add(Me.PróximoPedido)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.Imprimir)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "PedidoSiteServer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Pedido Site (Server)"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' The grid is read-only and blocks adding or deleting rows, so the order list cannot be
    ''' changed from the grid.
    ''' </summary>
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' AutoSize is on but the text is empty, so the label is zero pixels wide and also hidden until
    ''' code sets its text and shows it.
    ''' </summary>
    Friend WithEvents PróximoPedido As System.Windows.Forms.Label
    ''' <summary>
    ''' The interval is 5000 ms, or 5 s. Timer2 uses 1200000 ms (20 min) and Timer3 uses 1800000 ms
    ''' (30 min), which matches the Pausar button's "30 Minutos" text. None of the timers is enabled
    ''' by the designer, so they stay stopped until code starts them.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' Button4 finds its picture by the key "Impressora.ico", which is index 4, so renaming that
    ''' key breaks the button's image.
    ''' </summary>
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    ''' <summary>
    ''' This button starts hidden. The Imprimir check box is the visible print control.
    ''' </summary>
    Friend WithEvents Button4 As System.Windows.Forms.Button
    ''' <summary>
    ''' Each context menu holds a single item with the text Monitorar.
    ''' </summary>
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MonitorarToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MonitoratToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The order of the 20 items in AddRange sets their order on the strip from left to right.
    ''' </summary>
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents Monitorar As System.Windows.Forms.ToolStripButton
    Friend WithEvents Verificarpagos As System.Windows.Forms.ToolStripButton
    Friend WithEvents Imprimir As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' The Continuous style draws a solid bar, and with the default range of 0 to 100 the Value
    ''' must stay inside that range.
    ''' </summary>
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents AtualizarPreçosGeral As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Sair As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' No SetToolTip call is made here. The tool strip items show their own ToolTipText, not this
    ''' component.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    ''' <summary>
    ''' These buttons show only an image, so the placeholder Text never appears on screen. Tag
    ''' repeats the control's name.
    ''' </summary>
    Friend WithEvents AtualizarLojComm As System.Windows.Forms.ToolStripButton
    Friend WithEvents ExcluirPedido As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel2 As System.Windows.Forms.ToolStripLabel
    ''' <summary>
    ''' The Loja2 label, pause button and order box all start hidden. Only the LojComm controls are
    ''' visible.
    ''' </summary>
    Friend WithEvents PedidoLoja2 As System.Windows.Forms.ToolStripTextBox
    ''' <summary>
    ''' The Reg label starts hidden with the text "Reg".
    ''' </summary>
    Friend WithEvents Reg As System.Windows.Forms.ToolStripLabel
    ''' <summary>
    ''' This button shows only its image and has no ToolTipText, so its Text "Atualizar Grid" is
    ''' what its tooltip shows.
    ''' </summary>
    Friend WithEvents Atualizar As System.Windows.Forms.ToolStripButton
End Class
