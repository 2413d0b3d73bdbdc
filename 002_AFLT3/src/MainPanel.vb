' Declares the designer-managed part of a form that releases its component container when
' disposed, and holds as private fields the state for editing a light element: names, light type
' and colors, counts, spreads, level-of-detail and beacon values, enable flags, type flags, two
' GUID strings and base model bytes. Every field starts at its language default (Nothing, zero or
' False) except the timer, which is created along with the form.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is still disposed even if disposing the
        ' container throws.
        Try
            ' The container is only cleaned up on an explicit Dispose call; when disposing is
            ' False (the finalizer path), managed objects are left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets event handlers attach to these four controls through Handles clauses.
    ''' </summary>
    Friend WithEvents tbYBias_Approach As System.Windows.Forms.TextBox
    Friend WithEvents lblYBias_Approach As System.Windows.Forms.Label
    Friend WithEvents lblYBias As System.Windows.Forms.Label
    Friend WithEvents chkAttToScenery As System.Windows.Forms.CheckBox

#Region "Declarations"
    Private Const STR_DEFAULT As String = "Default"

    Private sName_Element As String
    Private sName_BaseModel As String
    Private sType_Light As String
    Private sColor_Front As String
    Private sColor_Back As String
    Private sPath_Save_Base As String

    Private bLightOnly As Boolean

    Private nQtyBulbs As Integer
    Private nSequence As Integer
    Private nSeed As Integer
    Private nStrobes As Integer

    Private nSpread_H As Integer
    Private nSpread_V As Integer
    Private nLOD_Range As Integer

    Private nBeacon_Period As Integer
    Private nBeacon_Strobes As Integer

    Private nHeading As Single
    Private nSlope As Single
    Private nBeacon_On_Sec As Single

    Private nLOD_Size_Min As Single
    Private nLOD_Size_Max As Single

    Private bEnable_Color_Front As Boolean
    Private bEnable_Color_Back As Boolean
    Private bEnable_Heading As Boolean
    Private bEnable_Slope As Boolean
    Private bEnable_Strobe As Boolean
    Private bEnable_Visibility As Boolean
    Private bEnable_Spread_H As Boolean
    Private bEnable_Spread_V As Boolean

    Private bDX9 As Boolean
    Private bKillShadow As Boolean
    Private bAttToScenery As Boolean

    Private bType_Omni As Boolean
    Private bType_Split As Boolean
    Private bType_Approach As Boolean
    Private bType_Strobe As Boolean
    Private bType_PAPI As Boolean
    Private bType_VASI As Boolean
    Private bType_Wigwag As Boolean
    Private bType_Beacon As Boolean

    Private sGuid_Call As String
    Private sGuid_Attach As String

    ''' <summary>
    ''' Stays Nothing until model bytes are assigned, so any code that reads it must check for
    ''' Nothing first.
    ''' </summary>
    Private dataBaseModel() As Byte
    Private bModelIsFSX As Boolean

    Private iLightType As Integer
    Private tmrStartUp As New Windows.Forms.Timer

    Private sPCL_Trigger_Prev As String

    Private sColor_Front_File As String
    Private sColor_Back_File As String

    ''' <summary>
    ''' Left at its default of False.
    ''' </summary>
    Private bNewElement As Boolean          'assume an element is being edited, not new
#End Region

End Class
