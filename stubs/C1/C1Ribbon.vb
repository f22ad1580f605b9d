' Sustituto de ComponentOne C1.Win.C1Ribbon: una cinta hecha con controles de Windows Forms. Cada RibbonTab es
' una pestaña (al elegirla lanza Select), cada RibbonGroup un cuadro con sus botones y cada RibbonButton un
' botón que lanza Click. Solo los miembros que usa Admin.
Imports System.ComponentModel

Namespace C1.Win.C1Ribbon

    Public Enum TextImageRelation
        Overlay = 0
        ImageBeforeText = 1
        TextBeforeImage = 2
        ImageAboveText = 3
        TextAboveImage = 4
    End Enum

    Public Class RibbonApplicationMenu
        Inherits Component
        Public Property Name As String
        Public Property LargeImage As Image
    End Class

    Public Class RibbonConfigToolBar
        Inherits Component
        Public Property Name As String
    End Class

    Public Class RibbonQat
        Inherits Component
        Public Property Name As String
    End Class

    Public Class RibbonButton
        Inherits Component
        Public Property Name As String
        Public Property Text As String
        Public Property LargeImage As Image
        Public Property SmallImage As Image
        Public Property TextImageRelation As TextImageRelation
        Public Event Click As EventHandler

        Friend Function CrearBoton() As Button
            Dim boton As New Button()
            boton.Name = Name
            boton.Text = Text
            boton.AutoSize = True
            boton.Image = If(LargeImage, SmallImage)
            ' Only ImageAboveText is kept. Every other TextImageRelation falls back to Overlay, so
            ' the image and text overlap where ComponentOne would place them side by side.
            boton.TextImageRelation = If(TextImageRelation = TextImageRelation.ImageAboveText, System.Windows.Forms.TextImageRelation.ImageAboveText, System.Windows.Forms.TextImageRelation.Overlay)
            AddHandler boton.Click, Sub(s, e) RaiseEvent Click(Me, EventArgs.Empty)
            Return boton
        End Function
    End Class

    Public Class RibbonGroup
        Inherits Component
        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property Items As New List(Of RibbonButton)
    End Class

    Public Class RibbonTab
        Inherits Component
        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
        Public Event [Select] As EventHandler
        Friend Pagina As TabPage
        Friend Cinta As C1Ribbon
        Private _visible As Boolean = True

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
                If Cinta IsNot Nothing Then Cinta.Acomodar()
            End Set
        End Property

        Friend Sub Seleccionar()
            RaiseEvent [Select](Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class C1Ribbon
        Inherits TabControl
        Implements ISupportInitialize

        Public Property ApplicationMenuHolder As RibbonApplicationMenu
        Public Property ConfigToolBarHolder As RibbonConfigToolBar
        Public Property QatHolder As RibbonQat
        Public ReadOnly Property Tabs As New List(Of RibbonTab)

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ' Al terminar la inicialización del diseñador se arma una pestaña por RibbonTab.
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ' Pages and buttons are built only here. Tabs, groups or buttons added after EndInit
            ' get no page or control and never show, unlike the ComponentOne ribbon.
            For Each tab As RibbonTab In Tabs
                tab.Cinta = Me
                tab.Pagina = New TabPage(tab.Text)
                tab.Pagina.Name = tab.Name
                Dim grupos As New FlowLayoutPanel()
                grupos.Dock = DockStyle.Fill
                For Each grupo As RibbonGroup In tab.Groups
                    Dim caja As New GroupBox()
                    caja.Text = grupo.Text
                    caja.AutoSize = True
                    Dim botones As New FlowLayoutPanel()
                    botones.AutoSize = True
                    botones.Dock = DockStyle.Fill
                    For Each boton As RibbonButton In grupo.Items
                        botones.Controls.Add(boton.CrearBoton())
                    Next
                    caja.Controls.Add(botones)
                    grupos.Controls.Add(caja)
                Next
                tab.Pagina.Controls.Add(grupos)
            Next
            Acomodar()
        End Sub

        Friend Sub Acomodar()
            TabPages.Clear()
            For Each tab As RibbonTab In Tabs
                If tab.Visible AndAlso tab.Pagina IsNot Nothing Then TabPages.Add(tab.Pagina)
            Next
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            Dim tab As RibbonTab = Tabs.Find(Function(t) t.Pagina Is SelectedTab)
            If tab IsNot Nothing Then tab.Seleccionar()
        End Sub
    End Class

End Namespace
