' Holds the designer-generated half of the main window: WithEvents fields for the controls that
' pick source images, annotation and log locations, source and destination databases and the item
' types to process, plus a few private fields shared across the class. Two connection-string
' constants are templates whose bracketed tokens have to be replaced with real values before use.
' Construction builds the controls through InitializeComponent, and Dispose releases the component
' container before the base form cleans up.
Imports System.IO
Imports Atalasoft.dotImage.Lib
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.Layers
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Every control is declared WithEvents so that methods can bind to its events with Handles
    ''' clauses, and Friend lets code elsewhere in the assembly reach it.
    ''' </summary>
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents grpSrc As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtAnnPath As System.Windows.Forms.TextBox
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents grpImg As System.Windows.Forms.GroupBox
    Friend WithEvents btnSrcImages As System.Windows.Forms.Button
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents btnAnnotations As System.Windows.Forms.Button
    Friend WithEvents btnLog As System.Windows.Forms.Button
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents grpDest As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtDestSql As System.Windows.Forms.TextBox
    Friend WithEvents txtSrcDatabase As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtSrcSql As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cboApplication As System.Windows.Forms.ComboBox
    Friend WithEvents txtAXData As System.Windows.Forms.TextBox
    Friend WithEvents txtAXImage As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents linkSettings As System.Windows.Forms.LinkLabel
    Friend WithEvents chkConvertAnnotations As System.Windows.Forms.CheckBox
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnSrcPath As System.Windows.Forms.Button
    Friend WithEvents txtSrcDataFolder As System.Windows.Forms.TextBox
    Friend WithEvents gbItems As System.Windows.Forms.GroupBox
    Friend WithEvents chkImages As System.Windows.Forms.CheckBox
    Friend WithEvents chkLegals As System.Windows.Forms.CheckBox
    Friend WithEvents chkParties As System.Windows.Forms.CheckBox
    Friend WithEvents chkDocuments As System.Windows.Forms.CheckBox
    Friend WithEvents chkSubdivisions As System.Windows.Forms.CheckBox
    Friend WithEvents chkInstruments As System.Windows.Forms.CheckBox
    Friend WithEvents chkTables As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents cboInstruments As System.Windows.Forms.ComboBox
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents btnTestDataSource As System.Windows.Forms.Button
    Friend WithEvents btnSrcFile As System.Windows.Forms.Button
    Friend WithEvents dlgFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txtDocNumber As System.Windows.Forms.TextBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents txtImageFolderName As System.Windows.Forms.TextBox
    Friend WithEvents txtSchema As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents chkSearchAll As System.Windows.Forms.CheckBox
    Friend WithEvents chkRotateAnnotation As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnnIDs As System.Windows.Forms.CheckBox

#Region " Private Variables "
    ''' <summary>
    ''' SQL Server template for the OLE DB provider using Integrated Security=SSPI, so Windows
    ''' credentials are used and no user name or password sits in the string. The [database] and
    ''' [server] tokens are literal text until something substitutes them.
    ''' </summary>
    Private Const CONSTR = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;" & _
        "Initial Catalog=[database];Data Source=[server];"
    ''' <summary>
    ''' Jet template whose data source is built as folder, backslash, file. For example, [FilePath]
    ''' = C:\img and [Database] = x.mdb give C:\img\x.mdb. A folder value that already ends in a
    ''' backslash produces a doubled separator.
    ''' </summary>
    Private Const IMGDB_CONSTR = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=[FilePath]\[Database];"
    ''' <summary>
    ''' The log stream and its writer are kept as fields so one log can stay open across many calls.
    ''' The Dispose override below releases only the component container, not these two.
    ''' </summary>
    Private mLogFile As FileStream
    Private mLogWriter As StreamWriter
    ''' <summary>
    ''' Starts as False, like every Boolean field, until code sets it.
    ''' </summary>
    Private mWarning As Boolean
    Private sDTname As String
    Private sDLname As String
#End Region 'Private Variables

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger step over this designer-managed constructor.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally guarantees the base form is disposed even when disposing the component
        ' container throws.
        Try
            ' When disposing is False the call comes from finalization, so managed objects are
            ' left alone. The container is only disposed when it actually exists.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Passing the same disposing flag lets the base Form apply the same
            ' managed-versus-finalizer rule to its own resources.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class 'frmMain
