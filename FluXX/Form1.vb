' Declares the fields, constants, Win32 imports and event-bound menu and panel members of one part
' of the partial Form1 class, which the designer attribute marks as designer generated. The
' imported SExtractor, Regression and NetServ.Net.Json namespaces let those fields use their types
' without qualification.
Imports NetServ.Net.Json
Imports SExtractor.SExtractor
Imports SExtractor.SExtractor.StarExtractor
Imports Regression

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const AstrometryNet As String = "Astrometry.Net"
    Private Const AstrometryNetLocalServer As String = "Astrometry.Net Local Server"
    Public Const applId As String = "FluXX"
    ''' <summary>
    ''' ASYNC and SYNC name the two Boolean values, so a True or False argument can carry a readable
    ''' name.
    ''' </summary>
    Private Const ASYNC As Boolean = True
    Private Const SYNC As Boolean = False
    Private Const SDSS As String = "SDSS-DR9"
    Private Const APASS As String = "APASS"

    Private APIKey As String
    Private astrometryNetSolver As String
    Private catalog As PhotometricRGB
    Private catalogFilename As String
    Private catalogLoadedFilename As String
    Private catalogRadius As Double
    Private checklabels() As System.Windows.Forms.Label
    Private fileSelectButtons() As System.Windows.Forms.Button
    Private fileTextBoxes() As System.Windows.Forms.TextBox
    Private latitude As Double
    Private nobs As Integer
    Private ObjectName As String
    Private programDir As String
    Private recentSolutions As DataTable
    Private recentSolutionsFilename As String
    Private recentSolutionsView As DataView
    Private r2bRegressAnylysis As regressionAnalysis
    Private r2gRegressAnylysis As regressionAnalysis
    Private recentDirectory As String
    Private resultTable As DataTable
    Private serverCity As String
    Private servers As Dictionary(Of String, String)
    Private serverURL As String
    ''' <summary>
    ''' Both arrays are declared without a size, so they stay Nothing until code allocates them.
    ''' </summary>
    Private sex() As SExtractor.SExtractor.StarExtractor
    Private solver As String
    Private solvers As Dictionary(Of String, String)
    Private starCollections() As List(Of SExtractor.SExtractor.StarExtractor.star)
    Private timerStart As DateTime
    Private Trace As Boolean
    Private wcs As WCSTransform.WCS
    Private wcsFilename As String
    Private wcsLoadedFilename As String
    Private wcsReUseDenied As Boolean
    Private usableFrame As Rectangle
    Private VOTableDirectory As String
    Private workingDirectory As String

    'Declare DLL function to find a child window.
    Private Declare Function FindWindowEx Lib "user32.dll" (ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr

    'Declare DLL function to change a window's text.
    Private Declare Function SetWindowText Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal text As String) As Integer

    ''' <summary>
    ''' Typing lParam as String makes the marshaller pass a pointer to a null-terminated ANSI copy
    ''' of the text, so this overload only suits messages whose lParam is a string.
    ''' </summary>
    Private Declare Function SendMessage Lib "User32.dll" _
    (ByVal hWnd As IntPtr, _
    ByVal uMsg As Integer, _
    ByVal wParam As Integer, _
    ByVal lParam As String) As Integer

    ''' <summary>
    ''' The designer pattern keeps components in this container so they can be disposed together
    ''' with the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods bind to these controls' events through Handles clauses, and the
    ''' bindings move with each reassignment of the field.
    ''' </summary>
    Friend WithEvents StarDetectorSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlLeftInTop As System.Windows.Forms.Panel
    Friend WithEvents rtbHelpExtinction As System.Windows.Forms.RichTextBox
    Friend WithEvents ShowDetectedStarsTool As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RDetectedStars As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GDetectedStars As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BDetectedStars As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolExportVTTables As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ExportExtCorrToolStrip As System.Windows.Forms.ToolStripMenuItem

End Class
