' Declares the fields a Windows form keeps for tag counts, run state, validators, helper controls
' and managers. The constructor builds the form's controls through InitializeComponent. Disposal
' releases the component container before the base form cleans up.
Imports NorthernApex
Imports NorthernApex.CabineTRACK
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.CabineTRACK.CWS
Imports NorthernApex.CabineTRACK.CWS.Comm
Imports NorthernApex.MachineInterface
Imports NorthernApex.Utilities
Imports NorthernApex.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Class-level Declarations"

#Region "General"

    ''' <summary>
    ''' Matches only whole strings of eleven characters: an uppercase letter, then a letter or
    ''' digit, then nine digits. For example, "AB123456789" matches but "AB12345678" fails.
    ''' </summary>
    Private Const TagIdPattern As String = "^[A-Z][A-Z0-9][0-9]{9}$"

    ''' <summary>
    ''' Shared, so every instance of the form sees one list, kept ordered by its string key.
    ''' </summary>
    Private Shared CodeInfos As New SortedList(Of String, Globals.CodeInfo)

    Private _formValidator As FormValidator
    Private SecondaryValidator As FormValidator
    Private TertiaryValidator As FormValidator
    Private _readerControl As M5eControl

#End Region

#Region "CWS properties"
    Private _coreClient As CoreClientControl

#End Region

#Region "AWC Control Declarations"

    Private RfidRecord As CWSRFIDRecord

#End Region

#Region "Application State"

    Private _runMode As frmMain.RunModes
    Private IsActive As Boolean

#End Region

    Private LastButton As System.Windows.Forms.Button

#Region "Tag processing and detection variables"
    Private StatusText As String
    Private TagsToWrite As Integer
    Private IsStarted As Boolean
    Private TagsWritten As Integer
    Private TagsInList As Integer
    Private CurrentTag As IAWCTag
#End Region

#Region "Managers"

    Private _shiftManager As ShiftManager
    Private _tagManager As TagManager

#End Region


#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                ' The container may still be Nothing, so disposing it unchecked could throw.
                If _components IsNot Nothing Then
                    _components.Dispose()
                End If
            End If
        Finally
            ' Sitting in Finally, the base cleanup still runs if disposing the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private _components As System.ComponentModel.IContainer

End Class
