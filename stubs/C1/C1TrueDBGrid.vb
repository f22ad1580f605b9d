' Sustituto de ComponentOne C1.Win.C1TrueDBGrid: una DataGridView que muestra la tabla asignada a DataSource,
' con los miembros de diseño que usa Admin.
Imports System.Drawing.Printing

Namespace C1.Win.C1TrueDBGrid

    Public Enum VisualStyle
        Custom = 0
        System = 1
        Office2003 = 2
        Office2007Blue = 3
    End Enum

    Public Class PreviewInfo
        Public Property Location As Point
        Public Property Size As Size
        Public Property ZoomFactor As Double
    End Class

    Public Class PrintInfo
        Public Property PageSettings As PageSettings
    End Class

    Public Class C1TrueDBGrid
        Inherits DataGridView

        Public Property Caption As String
        Public Property GroupByCaption As String
        Public ReadOnly Property Images As New List(Of Image)
        Public ReadOnly Property PreviewInfo As New PreviewInfo()
        Public ReadOnly Property PrintInfo As New PrintInfo()
        Public Property VisualStyle As VisualStyle
        ''' <summary>
        ''' PropBag is only stored. The column layout it carries in ComponentOne is never applied
        ''' here.
        ''' </summary>
        Public Property PropBag As String

        Public Sub New()
            Me.ReadOnly = True
            AllowUserToAddRows = False
        End Sub
    End Class

End Namespace
