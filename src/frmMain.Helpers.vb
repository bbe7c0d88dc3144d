' Handles logging, status-bar updates that refresh at most once per second, enabling or disabling
' the form's inputs, and building SQL literals and connection strings. Each connection string is a
' stored template whose placeholder tokens are replaced with text from the source or destination
' fields, so those fields must be filled before the builders are called.
Imports System.IO
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.Layout
Imports Atalasoft.Annotate.Renderers
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports System.Data.SqlClient
Imports System.Diagnostics

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " GUI Methods"

#Region " Buttons "

#End Region

#Region " Forms "
#End Region

#End Region

#Region " Helper Function for logging "

    Public Sub WriteLogEntry(ByVal msg As String)
        ' When the log stream can't be written, the message goes only to debug output and is lost
        ' from the log file.
        If mLogFile.CanWrite Then
            mLogWriter.WriteLine(msg)
        Else
            Debug.WriteLine("Can't write to log")
        End If
    End Sub

    Private LastStatus As DateTime
    Public Sub UpdateStatus(ByVal Message As String, Optional ByVal Force As Boolean = False)
        ' Refreshes only when a second has passed since the last refresh or Force is set; a call
        ' 0.4 seconds after the last refresh is dropped.
        If LastStatus.AddSeconds(1) <= Now() Or Force Then
            lblStatus.Text = Message
            ' DoEvents lets the label repaint while long work holds the UI thread.
            Application.DoEvents()
            LastStatus = Now
        End If
    End Sub

#End Region

#Region " Methods "

    Public Sub SetFormState(ByVal Enabled As Boolean)
        grpSrc.Enabled = Enabled
        grpDest.Enabled = Enabled
        radCopy.Enabled = Enabled
        radCopySkip.Enabled = Enabled
        radMove.Enabled = Enabled

        chkConvertAnnotations.Enabled = Enabled
        chkAnnIDs.Enabled = Enabled
        chkRotateAnnotation.Enabled = Enabled

        btnCancel.Enabled = Enabled
        linkSettings.Enabled = Enabled
        btnConvert.Enabled = Enabled
    End Sub

#End Region

#Region " Database Functions "

    Public Function SqlSafe(ByVal o As Object) As String
        ' Appending an empty string turns Nothing into an empty string, and each quote is then
        ' doubled, so it's becomes it''s.
        Dim s As String = o & ""
        Return s.Replace("'", "''")
    End Function

    Public Function GetJetConStr()
        Dim ConStr As String = IMGDB_CONSTR
        ConStr = ConStr.Replace("[FilePath]", txtSrcDataFolder.Text)
        ConStr = ConStr.Replace("[Database]", txtSrcDatabase.Text)
        Return ConStr
    End Function

    Public Function GetConStr() As String
        Dim ConStr As String = frmMain.CONSTR
        ConStr = ConStr.Replace("[server]", txtDestSql.Text)
        ConStr = ConStr.Replace("[database]", txtDestDatabase.Text)
        Return ConStr
    End Function

    Public Function GetSrcConStr() As String
        ' Uses the same template as GetConStr, filled from the source fields instead.
        Dim ConStr As String = frmMain.CONSTR
        ConStr = ConStr.Replace("[server]", txtSrcSql.Text)
        ConStr = ConStr.Replace("[database]", txtSrcDatabase.Text)
        Return ConStr
    End Function

#End Region

End Class
