<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormScanner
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormScanner))
        Me.ButtonEscanear = New System.Windows.Forms.Button()
        Me.ButtonEnviar = New System.Windows.Forms.Button()
        Me.PdfViewer = New PdfiumViewer.PdfViewer()
        Me.cbEliminarBlancas = New System.Windows.Forms.CheckBox()
        Me.cbEscalaGrises = New System.Windows.Forms.CheckBox()
        Me.CbOrigenes = New System.Windows.Forms.ComboBox()
        Me.LbOrigen = New System.Windows.Forms.Label()
        Me.TextBoxNumPaginas = New System.Windows.Forms.TextBox()
        Me.LabelNumPaginas = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ButtonEscanear
        '
        Me.ButtonEscanear.Location = New System.Drawing.Point(17, 10)
        Me.ButtonEscanear.Name = "ButtonEscanear"
        Me.ButtonEscanear.Size = New System.Drawing.Size(78, 27)
        Me.ButtonEscanear.TabIndex = 1
        Me.ButtonEscanear.Text = "Escanear"
        Me.ButtonEscanear.UseVisualStyleBackColor = True
        '
        'ButtonEnviar
        '
        Me.ButtonEnviar.Location = New System.Drawing.Point(17, 43)
        Me.ButtonEnviar.Name = "ButtonEnviar"
        Me.ButtonEnviar.Size = New System.Drawing.Size(78, 24)
        Me.ButtonEnviar.TabIndex = 2
        Me.ButtonEnviar.Text = "Enviar"
        Me.ButtonEnviar.UseVisualStyleBackColor = True
        '
        'PdfViewer
        '
        Me.PdfViewer.Location = New System.Drawing.Point(106, 0)
        Me.PdfViewer.Name = "PdfViewer"
        Me.PdfViewer.Size = New System.Drawing.Size(546, 637)
        Me.PdfViewer.TabIndex = 3
        '
        'cbEliminarBlancas
        '
        Me.cbEliminarBlancas.AutoSize = True
        Me.cbEliminarBlancas.Checked = True
        Me.cbEliminarBlancas.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbEliminarBlancas.Location = New System.Drawing.Point(13, 74)
        Me.cbEliminarBlancas.Name = "cbEliminarBlancas"
        Me.cbEliminarBlancas.Size = New System.Drawing.Size(102, 17)
        Me.cbEliminarBlancas.TabIndex = 4
        Me.cbEliminarBlancas.Text = "Eliminar blancas"
        Me.cbEliminarBlancas.UseVisualStyleBackColor = True
        '
        'cbEscalaGrises
        '
        Me.cbEscalaGrises.AutoSize = True
        Me.cbEscalaGrises.Location = New System.Drawing.Point(12, 98)
        Me.cbEscalaGrises.Name = "cbEscalaGrises"
        Me.cbEscalaGrises.Size = New System.Drawing.Size(103, 17)
        Me.cbEscalaGrises.TabIndex = 5
        Me.cbEscalaGrises.Text = "Escala de grises"
        Me.cbEscalaGrises.UseVisualStyleBackColor = True
        '
        'CbOrigenes
        '
        Me.CbOrigenes.FormattingEnabled = True
        Me.CbOrigenes.Location = New System.Drawing.Point(9, 147)
        Me.CbOrigenes.Name = "CbOrigenes"
        Me.CbOrigenes.Size = New System.Drawing.Size(121, 21)
        Me.CbOrigenes.TabIndex = 6
        '
        'LbOrigen
        '
        Me.LbOrigen.AutoSize = True
        Me.LbOrigen.Location = New System.Drawing.Point(9, 128)
        Me.LbOrigen.Name = "LbOrigen"
        Me.LbOrigen.Size = New System.Drawing.Size(104, 13)
        Me.LbOrigen.TabIndex = 7
        Me.LbOrigen.Text = "Seleccione escaner:"
        '
        'TextBoxNumPaginas
        '
        Me.TextBoxNumPaginas.Location = New System.Drawing.Point(77, 184)
        Me.TextBoxNumPaginas.Name = "TextBoxNumPaginas"
        Me.TextBoxNumPaginas.ReadOnly = True
        Me.TextBoxNumPaginas.Size = New System.Drawing.Size(53, 20)
        Me.TextBoxNumPaginas.TabIndex = 8
        '
        'LabelNumPaginas
        '
        Me.LabelNumPaginas.AutoSize = True
        Me.LabelNumPaginas.Location = New System.Drawing.Point(12, 184)
        Me.LabelNumPaginas.Name = "LabelNumPaginas"
        Me.LabelNumPaginas.Size = New System.Drawing.Size(59, 13)
        Me.LabelNumPaginas.TabIndex = 9
        Me.LabelNumPaginas.Text = "Nº páginas"
        '
        'FormScanner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(652, 634)
        Me.Controls.Add(Me.LabelNumPaginas)
        Me.Controls.Add(Me.TextBoxNumPaginas)
        Me.Controls.Add(Me.LbOrigen)
        Me.Controls.Add(Me.CbOrigenes)
        Me.Controls.Add(Me.cbEscalaGrises)
        Me.Controls.Add(Me.cbEliminarBlancas)
        Me.Controls.Add(Me.PdfViewer)
        Me.Controls.Add(Me.ButtonEnviar)
        Me.Controls.Add(Me.ButtonEscanear)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormScanner"
        Me.Text = "EvveRaScanner"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonEscanear As Button
    Friend WithEvents ButtonEnviar As Button
    Friend WithEvents PdfViewer As PdfiumViewer.PdfViewer
    Friend WithEvents cbEliminarBlancas As CheckBox
    Friend WithEvents cbEscalaGrises As CheckBox
    Friend WithEvents CbOrigenes As ComboBox
    Friend WithEvents LbOrigen As Label
    Friend WithEvents TextBoxNumPaginas As TextBox
    Friend WithEvents LabelNumPaginas As Label
End Class
