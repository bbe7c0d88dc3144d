Imports System.Reflection

''' <summary>
''' The window's own jobs: start, the settings link, the source and destination lists, the date box
''' and Cancel.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartFillsSettingsVersionAndLists()
        Using ws As New Workspace
            ws.AddApp("PLATS")
            Dim form = ws.OpenForm()
            ' The form opens with the workspace settings that OpenForm saved: Server stands for
            ' both database servers, AX with its xtender schema is the source, DocPro is the
            ' destination and Logs is the log folder.
            Assert.Equal("CALVOTEC AppXtender Image Conversion", form.Text)
            Assert.NotNull(form.Icon)
            Assert.Matches("^Version \d+\.\d+", form.lblVersion.Text)
            Assert.Equal({ws.Server, "AX", "xtender", ws.Server, "DocPro", ws.Logs},
                         {form.txtSrcSql.Text, form.txtSrcDatabase.Text, form.txtSchema.Text, form.txtDestSql.Text, form.txtDestDatabase.Text, form.txtLog.Text})
            ' Each list starts with an empty entry. Departments were inserted as Recorder then
            ' Clerk but appear as Clerk, Recorder, so the form sorts them.
            Assert.Equal({"", "PLATS"}, form.cboApplication.Items.Cast(Of String))
            Assert.Equal({"", "Clerk", "Recorder"}, form.cboDepartments.Items.Cast(Of String))
            Assert.Equal({"", "DEED"}, form.cboInstruments.Items.Cast(Of String))

            ' The two annotation sub-options are disabled until Convert Annotations is checked.
            ' Unchecking it again both disables and unchecks them.
            Assert.False(form.chkAnnIDs.Enabled Or form.chkRotateAnnotation.Enabled)
            form.chkConvertAnnotations.Checked = True
            Assert.True(form.chkAnnIDs.Enabled And form.chkRotateAnnotation.Enabled)
            form.chkAnnIDs.Checked = True
            form.chkRotateAnnotation.Checked = True
            form.chkConvertAnnotations.Checked = False
            Assert.False(form.chkAnnIDs.Enabled Or form.chkRotateAnnotation.Enabled Or form.chkAnnIDs.Checked Or form.chkRotateAnnotation.Checked)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SaveServerSettingsComeBackAtTheNextStart()
        Using ws As New Workspace
            ' The other folder copies the workspace layout, with one file per database and one per
            ' database and schema, so the saved settings can point at a second working server.
            Dim other = Path.Combine(ws.Root, "other")
            Directory.CreateDirectory(other)
            File.Copy(ws.DestDb, Path.Combine(other, "DEST.db"))
            File.Copy(ws.SourceDb, Path.Combine(other, "SRC.dbo.db"))
            File.Copy(Path.Combine(ws.Server, "AX.db"), Path.Combine(other, "SRC.db"))
            Dim form = ws.OpenForm()
            form.txtSrcSql.Text = other
            form.txtSrcDatabase.Text = "SRC"
            form.txtSchema.Text = "dbo"
            form.txtDestSql.Text = other
            form.txtDestDatabase.Text = "DEST"
            form.txtLog.Text = ws.Root
            ' OnLinkClicked is protected, so it is invoked through reflection on linkSettings to
            ' raise LinkClicked as a click would. Messages closes the confirmation box and records
            ' its text.
            Dim shown = Workspace.Messages(Sub() GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.linkSettings, {New LinkLabelLinkClickedEventArgs(Nothing)}))
            Assert.Equal({"Server settings were successfully saved"}, shown)
            form.Close()

            ' Reload discards the in-memory values and rereads the stored settings, so the check
            ' below proves they were persisted.
            Global.DalsaRa.My.MySettings.Default.Reload()
            With Global.DalsaRa.My.MySettings.Default
                Assert.Equal({other, "SRC", "dbo", other, "DEST", ws.Root}, {.SrcServer, .SourceData, .DBSchema, .DestServer, .DestDatabase, .LogPath})
            End With
            ' A plain frmMain is used because OpenForm would overwrite the settings with the
            ' workspace defaults.
            Dim again As New frmMain
            again.Show()
            Assert.Equal({other, "SRC", "dbo", other, "DEST", ws.Root},
                         {again.txtSrcSql.Text, again.txtSrcDatabase.Text, again.txtSchema.Text, again.txtDestSql.Text, again.txtDestDatabase.Text, again.txtLog.Text})
            again.Close()
        End Using
    End Sub

    <Fact>
    Public Sub LeavingTheSourceBoxesListsApplicationsOrSaysWhy()
        Using ws As New Workspace
            ws.AddApp("PLATS")
            Dim form = ws.OpenForm()
            ' MISC is added after the form opened, so it only shows up if leaving the source box
            ' reloads the list. It sorts before PLATS.
            ws.AddApp("MISC")
            Workspace.Leave(form.txtSrcDatabase)
            Assert.Equal({"", "MISC", "PLATS"}, form.cboApplication.Items.Cast(Of String))

            ' No Missing database exists in the server folder. The connect message appears and the
            ' earlier list is left untouched.
            form.txtSrcDatabase.Text = "Missing"
            Assert.Equal({"Unable to connect to source database. Make sure server and database are entered correctly."},
                         Workspace.Messages(Sub() Workspace.Leave(form.txtSchema)))
            Assert.Equal({"", "MISC", "PLATS"}, form.cboApplication.Items.Cast(Of String))

            form.txtSrcDatabase.Text = "AX"
            ' The database exists but the schema does not, which gives a different message from a
            ' failed connection.
            form.txtSchema.Text = "nowhere"
            Assert.Equal({"Unable to load application list. Make sure the schema name is correct."},
                         Workspace.Messages(Sub() Workspace.Leave(form.txtSchema)))

            form.txtSchema.Text = "xtender"
            ' AddApp gives every application dlname ae_dl1 and dtname ae_dt1, and selecting MISC
            ' copies them into the image and data boxes.
            form.cboApplication.SelectedItem = "MISC"
            Assert.Equal({"ae_dl1", "ae_dt1"}, {form.txtAXImage.Text, form.txtAXData.Text})
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub LeavingTheDestinationDatabaseListsDepartmentsAndInstruments()
        Using ws As New Workspace
            Dim form = ws.OpenForm()
            ' These rows are added after the form opened, so they appear only because leaving the
            ' destination box reloads both lists.
            Workspace.Exec(ws.DestDb, "INSERT INTO Departments (DeptName) VALUES ('Assessor')")
            Workspace.Exec(ws.DestDb, "INSERT INTO Instruments (Name) VALUES ('LIEN')")
            Workspace.Leave(form.txtDestDatabase)
            Assert.Equal({"", "Assessor", "Clerk", "Recorder"}, form.cboDepartments.Items.Cast(Of String))
            Assert.Equal({"", "DEED", "LIEN"}, form.cboInstruments.Items.Cast(Of String))
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub LeavingTheDateBoxFormatsWhatItCan()
        Using ws As New Workspace
            Dim form = ws.OpenForm()
            ' DayOfWeek counts Sunday as 0, so a Wednesday (3) moves back 2 days to Monday, while
            ' a Sunday moves forward 1 day to the next Monday.
            Dim monday = Now.AddDays(1 - Now.DayOfWeek).ToString("MM/dd/yyyy")
            ' Each entry is input|expected. Four digits take the current year, six digits read 19
            ' as 2019, and text that is not a date, or 7/44 with no such day, leaves the box
            ' empty.
            For Each entry In {"T|" & Now.ToString("MM/dd/yyyy"), "y|" & Now.AddDays(-1).ToString("MM/dd/yyyy"), "MON|" & monday,
                               "0704|07/04/" & Now.Year, "070419|07/04/2019", "07042019|07/04/2019", "7/4/2019|07/04/2019", "no date|", "7/44/2019|"}
                Dim parts = entry.Split("|"c)
                form.txtDate.Text = parts(0)
                Workspace.Leave(form.txtDate)
                Assert.Equal(parts(1), form.txtDate.Text)
            Next
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub CancelClosesTheWindow()
        Using ws As New Workspace
            Dim form = ws.OpenForm()
            ' IsDisposed being true shows that Cancel closed the shown form rather than just
            ' hiding it.
            form.btnCancel.PerformClick()
            Assert.True(form.IsDisposed)
        End Using
    End Sub

End Class
