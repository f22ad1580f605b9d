' Declares the fields and controls of a Windows Forms window. The fields hold a connection string,
' data views, an Administracion instance and process handles, and the controls are ribbon, grid,
' combo-box, button and label references. Dispose releases the designer's component container
' before the base form cleans up.
Imports System.Data
Imports C1.Win.C1TrueDBGrid
Imports Administracion

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declaracion de variables globales"
    Dim conexion As String
    Dim resultview As System.Data.DataViewManager
    'Instancias clase locales
    Dim objAdministracion As New Administracion
    Dim objDataSet As System.Data.DataSet
    ''' <summary>
    ''' Defaults to False until something assigns it.
    ''' </summary>
    Dim chkValue As Boolean

    Private proc As Process
    Private processes() As Process
    ''' <summary>
    ''' Starts as False because Visual Basic initializes Boolean fields to False.
    ''' </summary>
    Private blnProcesoActivado As Boolean
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the components throws.
        Try
            ' When disposing is False the call comes from finalization, where other managed
            ' objects must not be touched, so only explicit disposal releases the components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, any Handles clause on them stays attached to whatever
    ''' control the field currently holds.
    ''' </summary>
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents RibbonButton7 As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents GroupBoxActualizarSistema As System.Windows.Forms.GroupBox
    Friend WithEvents ComboBox4 As System.Windows.Forms.ComboBox
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents RibbonTab2 As C1.Win.C1Ribbon.RibbonTab
    Friend WithEvents RibbonGroup1 As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents RibbonButton41 As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents GroupBoxPermisosEmpresa As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSelectE As System.Windows.Forms.Button
    Friend WithEvents cmbGrupoE As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cmdGuardar As System.Windows.Forms.Button
    Friend WithEvents dgvPEmpresa As System.Windows.Forms.DataGridView
    Friend WithEvents cmdConfiguraE As System.Windows.Forms.Button
    Friend WithEvents cmbSistemaE As System.Windows.Forms.ComboBox
    Friend WithEvents cmbUsuarioE As System.Windows.Forms.ComboBox
End Class
