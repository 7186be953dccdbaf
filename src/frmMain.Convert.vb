' Runs one whole conversion from the settings on the form. It reads the server, database and
' folder names from the text boxes, opens the destination SQL Server connection, and creates the
' ConversionKey, ConversionLog and ConvReviewMissingDocsDB tables if they are missing. It then
' opens the text log files and the source connections and works through the checked sections in a
' fixed order, most of them by handing acAccess or lfAccess plus the destination connection to a
' modMain routine. Each checked section writes a start row and an end row through
' WriteConversionLog, and a line to the text log. The form stays disabled under a wait cursor
' until the last section returns, and only then are the log writers flushed and every connection
' closed.
Imports ConversionStorage
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Does all its work in one synchronous pass and reads and sets form controls directly, so it
    ''' has to run on the thread that owns the form. The wait cursor and SetFormState(False) are the
    ''' only signs of progress the user sees until it returns.
    ''' </summary>
    Public Sub Convert()

        ' The text boxes are read once here, so edits made to them during the run are not seen.
        ' The exception is txtLaserficheSrcImages, which is read later, when the Laserfiche
        ' initializer is chosen. The check boxes are also read live, each at the point where its
        ' section starts.
        Dim srcAcclaimServer = Me.txtSrcAcclaimServer.Text
        Dim srcAcclaimDB = Me.txtSrcAcclaimDB.Text
        Dim srcLaserficheServer = Me.txtSrcLaserficheServer.Text
        Dim srcLaserficheDB = Me.txtSrcLaserficheDB.Text
        Dim destSQL = Me.txtDestSql.Text
        Dim destDatabase = Me.txtDestDatabase.Text
        Dim logFolder = Me.txtLogFolder.Text
        Dim srcFiles = Me.txtSrcFiles.Text
        ' "[database]" is replaced first and "[server]" second, both with Replace. For example,
        ' destSQL "SQL01" and destDatabase "Conv" give "Data Source=SQL01;Initial
        ' Catalog=Conv;Integrated Security=SSPI;". Integrated Security means the login is the
        ' Windows account running the program.
        Dim destConnString = Replace(Replace("Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;", "[database]", destDatabase), "[server]", destSQL)
        Dim destSQLConn As New SqlConnection(destConnString)
        ' The destination is opened before anything else. A wrong server or database name
        ' therefore throws here, before any table, log file or source connection is touched.
        destSQLConn.Open()
        ' DataController is given the same server and database names as plain strings. The open
        ' destSQLConn reaches the section routines only through their arguments further down.
        DataController.CreateConnectionString(destSQL, destDatabase)
        ' Stays unassigned until every section has finished, when it carries the completion
        ' message.
        Dim conversionStatus As Status

        ' Makes the folder end in a backslash so that it can serve as the dbq folder. For example,
        ' "C:\Data" becomes "C:\Data\", and a value already ending in "\" is left unchanged.
        If srcFiles.EndsWith("\") = False Then
            srcFiles &= "\"
        End If

        ' The text-file ODBC connection is created here but opened only after both OleDb source
        ' connections are open.
        Dim odbcConn As New OdbcConnection

        odbcConn.ConnectionString = "Driver={Microsoft Text-Treiber (*.txt; *.csv)};dbq=" & srcFiles


        ' The two OleDb source connections are created without a connection string. Their strings
        ' are filled in, and the connections opened, only after the log files exist.
        Dim acclaimAccess As New OleDb.OleDbConnection
        Dim acclaimSQLConnStr = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        Dim laserficheAccess As New OleDb.OleDbConnection
        Dim laserficheSQLConnStr = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"

        ' Each of the three support tables is created only when HasConversionTable reports it
        ' absent. A rerun against the same destination therefore keeps the rows from earlier runs
        ' and never recreates the tables.
        If GlobalMethods.HasConversionTable(destSQLConn, "ConversionKey") = False Then

            Dim cmdText As String = String.Empty
            Dim cmd As New SqlCommand
            cmd.Connection = destSQLConn
            ' ConversionKey holds a DocID int next to the varchar DocumentID, Department and
            ' AttachmentID. All four columns are nullable, and no key or uniqueness is enforced on
            ' them.
            cmdText = "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [Department] varchar(50), [AttachmentID] varchar(50))"
            cmd.CommandText = cmdText
            cmd.ExecuteNonQuery()
            ' The name idxID is used again for an index on each of the other two tables. SQL
            ' Server scopes index names to their table, so the repeats do not collide.
            cmdText = "CREATE INDEX idxID ON ConversionKey (DocumentID, DocID)"
            cmd.CommandText = cmdText
            cmd.ExecuteNonQuery()
        End If

        If GlobalMethods.HasConversionTable(destSQLConn, "ConversionLog") = False Then

            Dim cmdText As String = String.Empty
            Dim cmd As New SqlCommand
            cmd.Connection = destSQLConn

            ' LogId is an IDENTITY primary key, so every logged row gets an increasing number in
            ' insert order. All other columns are nullable, and the three section/type/action
            ' columns accept at most 50 characters.
            cmdText = "CREATE TABLE ConversionLog " & _
                        "([DocNumber] varchar(50), [ConversionSection] varchar(50), [Type] varchar(50), [EventTime] DateTime, " & _
                        "[ActionTaken] varchar(50), [Corrected] bit, [Comment] varchar(255), [OriginalValue] varchar(MAX), " & _
                        "[NewValue] varchar(MAX), [Exception] varchar(MAX), [InnerException] varchar(MAX), [DocID] int," & _
                        "[LogId] int IDENTITY(1,1) NOT NULL, " & _
                        " CONSTRAINT [PK_ConversionLog] PRIMARY KEY CLUSTERED " & _
                        "([LogId] ASC)" & _
                        ")"

            cmd.CommandText = cmdText
            cmd.ExecuteNonQuery()
            ' The index leads with DocID, the value the calls in this method pass as 0 for
            ' run-level and section-level rows.
            cmdText = "CREATE INDEX idxID ON ConversionLog (DocID, DocNumber)"
            cmd.CommandText = cmdText
            cmd.ExecuteNonQuery()

            ' conversion_data_enabled is set only in the branch that creates ConversionLog. It is
            ' therefore written once, on the first run against a destination that lacks that
            ' table, and later runs leave its value alone.
            GlobalMethods.SetOption("conversion_data_enabled", "yes", destSQLConn)

            cmd.Dispose()
        End If

        If GlobalMethods.HasConversionTable(destSQLConn, "ConvReviewMissingDocsDB") = False Then
            Dim cmdText As String = String.Empty
            Dim cmd As New SqlCommand
            cmd.Connection = destSQLConn

            ' Each row records a DocNumber next to the expected and actual next numbers, with
            ' Book, Page, VolCert, DocID, DepartmentID and RecordingDate. ID is an IDENTITY
            ' primary key that numbers the rows as they are inserted.
            cmdText = "CREATE TABLE ConvReviewMissingDocsDB " & _
                        "([ID] int IDENTITY(1,1) NOT NULL, [DocNumber] varchar(20), [ExpectedNextDocNumber] varchar(20), [NextDocNumber] varchar(20), [Book] varchar(30), " & _
                        "[Page] varchar(10), [VolCert] varchar(10), [DocID] int, [DepartmentID] int, [RecordingDate] datetime " & _
                        "CONSTRAINT [PK_ConvReviewMissingDocsDB] PRIMARY KEY CLUSTERED([ID] ASC))"
            cmd.CommandText = cmdText
            cmd.ExecuteNonQuery()
            ' A third index, again named idxID, covering DocID, DocNumber and RecordingDate in
            ' that order.
            cmdText = "CREATE INDEX idxID ON ConvReviewMissingDocsDB (DocID, DocNumber, RecordingDate)"
            cmd.CommandText = cmdText
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End If

        ' The wait cursor and SetFormState(False) are undone together by the pair of calls after
        ' the completion message at the end of this method.
        Me.Cursor = Cursors.WaitCursor
        Me.SetFormState(False)

        ' Gives the log folder the same trailing backslash as the source folder. For example,
        ' "C:\Logs" yields "C:\Logs\ConversionLog.txt" below.
        If logFolder.EndsWith("\") = False Then
            logFolder = logFolder & "\"
        End If

        ' FileMode.Create replaces any existing ConversionLog.txt, so each run starts its text log
        ' empty. These member writers stay open for the whole run and are closed only at the end
        ' of this method.
        mLogFileFileStream = New System.IO.FileStream(logFolder & "ConversionLog.txt", System.IO.FileMode.Create)
        mLogFileStreamWriter = New System.IO.StreamWriter(mLogFileFileStream)

        ' The two daily-recording logs are opened only when chkLFDailyRecordings is checked. The
        ' same box guards the section that writes to them and the close at the end, so writes and
        ' closes only reach writers that were opened.
        If chkLFDailyRecordings.Checked = True Then
            mDailyRecLogFileFileStream = New System.IO.FileStream(logFolder & "DailyRecConversionLog.txt", System.IO.FileMode.Create)
            mDailyRecLogFileStreamWriter = New System.IO.StreamWriter(mDailyRecLogFileFileStream)
            mDailyRecExistingLogFileFileStream = New System.IO.FileStream(logFolder & "DailyRecExistingConversionLog.txt", System.IO.FileMode.Create)
            mDailyRecExistingLogFileStreamWriter = New System.IO.StreamWriter(mDailyRecExistingLogFileFileStream)
        End If

        ' Run-level rows pass 0 and empty strings where document values would go. The event type
        ' comes from the enum name with underscores turned into spaces: EventType.Start_Conversion
        ' gives "Start_Conversion", which becomes "Start Conversion".
        WriteConversionLog(0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, "Begin conversion", _
                                ConversionSections.Conversion.ToString(), EventType.Start_Conversion.ToString().Replace("_", " "))
        ' ToShortDateString and ToLongTimeString use the current culture, so the stamp format in
        ' the text log follows the machine's regional settings.
        Me.WriteLogEntry("Begin conversion [" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

        'Start by importing info to the Instruments table, it will be used at various points throughout the importer
        Dim acAccess As Object = acclaimAccess
        ' acAccess, set just above, refers to this same OleDbConnection instance held as Object.
        ' Opening acclaimAccess here therefore also opens the connection the Acclaim routines
        ' receive through acAccess.
        acclaimSQLConnStr = Replace(Replace("Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];", "[database]", srcAcclaimDB), "[server]", srcAcclaimServer)
        acclaimAccess.ConnectionString = acclaimSQLConnStr
        acclaimAccess.Open()
        ' lfAccess is likewise the laserficheAccess instance held as Object. It is open by the
        ' time the Laserfiche initializer and sections get it.
        Dim lfAccess As Object = laserficheAccess
        ' Built the same way as the destination string, with the database substituted before the
        ' server, from the srcLaserficheServer and srcLaserficheDB boxes.
        laserficheSQLConnStr = Replace(Replace("Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];", "[database]", srcLaserficheDB), "[server]", srcLaserficheServer)
        laserficheAccess.ConnectionString = laserficheSQLConnStr
        laserficheAccess.Open()
        ' The dbq value names the folder whose text
        ' files the driver reads as tables, and the driver name must match the installed ODBC
        ' driver exactly.
        ' All three source connections are opened on every run, whatever is checked, so the
        ' Acclaim server, the Laserfiche server and the text-file folder must all be reachable
        ' even when only one section is selected.
        odbcConn.ConnectionString = "Driver={Microsoft Text-Treiber (*.txt; *.csv)};dbq=" & srcFiles
        odbcConn.Open()

        ' Instruments is logged under its own section value. Subdivisions and Customers below are
        ' both logged under ConversionSections.Lookups, so queries on ConversionLog by section
        ' group those two together.
        If Me.chkInst.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Instruments", _
                                             ConversionSections.Instruments.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting instruments...")
            modMain.ConvertInstruments(acAccess, destSQLConn)
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Instruments", _
                                             ConversionSections.Instruments.ToString(), EventType.End_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting instruments...")
        End If

        If Me.chkSubdiv.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Subdivisions", _
                                             ConversionSections.Lookups.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting subdivisions...")
            ' Like Instruments and Customers, this reads through acAccess and writes through the
            ' open destination connection it is given.
            modMain.ConvertSubdivisions(acAccess, destSQLConn)
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Subdivisions", _
                                             ConversionSections.Lookups.ToString(), EventType.End_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting subdivisions...")
        End If

        If Me.chkCust.Checked = True Then

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Customers", _
                                             ConversionSections.Lookups.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Customers...")

            modMain.ConvertCustomers(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Customers", _
                                             ConversionSections.Lookups.ToString(), EventType.End_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Customers...")
        End If

        ' One of the two Laserfiche initializers runs on every pass, whatever section boxes are
        ' checked, so txtLaserficheSrcImages and lfAccess are used even when no Laserfiche section
        ' is selected. chkWO29891 picks the variant, and further down the same box also turns on
        ' the ConvertLaserficheWO29891 section.
        If chkWO29891.Checked = True Then
            Call modMain.InitializeLaserficheWO29891Variables(txtLaserficheSrcImages.Text, lfAccess, destSQLConn)
        Else
            Call modMain.InitializeLaserficheVariables(txtLaserficheSrcImages.Text, lfAccess, destSQLConn)
        End If

        ' The lfAccess sections run in the order written below, all after the initializer chosen
        ' above. Each one is bracketed by start and end rows under its own ConversionSections
        ' value.
        If Me.chkLFDepositPlats.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Deposit Plats", _
                                            ConversionSections.LFDepositPlats.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            ' From here on, the text log lines carry a date and time stamp, unlike the
            ' Instruments, Subdivisions and Customers lines above.
            Me.WriteLogEntry("Converting Laserfiche Deposit Plats...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheDepositPlats(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Deposit Plats", _
                                             ConversionSections.LFDepositPlats.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' Plats come after Deposit Plats. Both take the same lfAccess and destination connection.
        If chkLFPlats.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Plats", _
                                            ConversionSections.LFPlats.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Plats... [" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserfichePlats(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Plats", _
                                                 ConversionSections.LFPlats.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' Deaths and Military each log under their own section value, LFDeaths and LFMilitary.
        If Me.chkLFDeaths.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Deaths", _
                                            ConversionSections.LFDeaths.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Deaths...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheDeaths(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Deaths", _
                                                 ConversionSections.LFDeaths.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        If Me.chkLFMilitary.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Military", _
                                            ConversionSections.LFMilitary.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Military...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheMilitaryDischarges(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Military", _
                                                 ConversionSections.LFMilitary.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' Current and old marriage licenses are separate sections with separate routines, and run
        ' in this order when both are checked.
        If Me.chkLFMarrLic.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Marr Lic", _
                                            ConversionSections.LFMarriageLics.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Marr Lic...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheMarriageLicenses(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Marr Lic", _
                                                 ConversionSections.LFMarriageLics.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        If Me.chkLFOldMarrLic.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Old Marr Lic", _
                                            ConversionSections.LFOldMarriageLics.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Old Marr Lic...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheOldMarriageLicenses(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Old Marr Lic", _
                                                 ConversionSections.LFOldMarriageLics.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If


        ' Besides the usual rows, this section writes begin and finish lines to both
        ' daily-recording logs. Their writers exist because the same check box opened them before
        ' any section ran.
        If Me.chkLFDailyRecordings.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Daily Recordings", _
                                            ConversionSections.LFDailyRecordings.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Daily Recordings...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")
            Me.WriteDailyRecLogEntry("Began Laserfiche Daily Recordings... [" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")
            Me.WriteDailyRecExistingLogEntry("Began Laserfiche Daily Recordings Pre-Existing Documents... [" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")
            ' Runs between the begin and finish lines of the two daily-recording logs, so any
            ' entries the routine adds to those logs fall between them.
            modMain.ConvertLaserficheDailyRecordings(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Daily Recordings", _
                                                 ConversionSections.LFDailyRecordings.ToString(), EventType.End_Section.ToString().Replace("_", " "))
            Me.WriteDailyRecLogEntry("Finished Laserfiche Daily Recordings... [" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")
            Me.WriteDailyRecExistingLogEntry("Finished Laserfiche Daily Recordings Pre-Existing Documents... [" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")
        End If

        ' Marriage applications run after daily recordings and before reception books.
        If Me.chkLFMarrApps.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Marr Apps", _
                                            ConversionSections.LFMarriageApps.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Marr Apps...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheMarriageApplications(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Marr Apps", _
                                                 ConversionSections.LFMarriageApps.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' Reception books and the grantor/grantee index that follows both take lfAccess and the
        ' destination connection.
        If Me.chkLFReceptionBook.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Reception Books", _
                                            ConversionSections.LFReceptionBooks.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Reception Books...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheReceptionBooks(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Reception Books", _
                                                 ConversionSections.LFReceptionBooks.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        If chkLFGrantorGranteeHistoricalIndex.Checked = True Then

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Grantor/Grantee Index", _
                                            ConversionSections.LFGrantorGranteeIndex.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Grantor/Grantee Index...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheGrantorGranteeIndex(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Grantor/Grantee Index", _
                                                 ConversionSections.LFGrantorGranteeIndex.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' The miscellaneous index logs under LFMiscIndex.
        If Me.chkLFMiscIndex.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Misc Index", _
                                            ConversionSections.LFMiscIndex.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Misc Index...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheMiscellaneousIndex(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Misc Index", _
                                                 ConversionSections.LFMiscIndex.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' The same check box already chose InitializeLaserficheWO29891Variables above, so this
        ' section always follows that variant of the initializer.
        If Me.chkWO29891.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Data for WO 29891", _
                                            ConversionSections.LFWO29891.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Data for WO 29891...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheWO29891(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Data for WO 29891", _
                                                 ConversionSections.LFWO29891.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' The text log says "Marriage Index" while the table rows say "Old Marriage Index". Both
        ' belong to the LFOldMarrIndex section.
        If Me.chkLFOldMarrIndex.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Laserfiche Old Marriage Index", _
                                            ConversionSections.LFOldMarrIndex.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Laserfiche Marriage Index...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertLaserficheOldMarriageIndex(lfAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Laserfiche Marriage Index", _
                                                 ConversionSections.LFOldMarrIndex.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        'Next, import documents
        If Me.chkAcclaimDocs.Checked = True Then
            ' The Acclaim record sections run after every lfAccess section. Documents come first,
            ' then parties, legals, the bulk updates and related docs.
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Documents", _
                                             ConversionSections.AcclaimDocuments.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
            Me.WriteLogEntry("Converting Acclaim documents...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertAcclaimDocuments(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim Documents", _
                                             ConversionSections.AcclaimDocuments.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If


        ' Parties follow documents and use the same acAccess connection.
        If Me.chkAcclaimNames.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Parties", _
                                             ConversionSections.AcclaimParties.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim parties...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertAcclaimParties(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim Parties", _
                                                 ConversionSections.AcclaimParties.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' Legals run before the two bulk update sections, which are logged under the same
        ' AcclaimLegals section.
        If Me.chkAcclaimLegal.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Legals", _
                                             ConversionSections.AcclaimLegals.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim legals...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertAcclaimLegals(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim Legals", _
                                                ConversionSections.AcclaimLegals.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If


        ' The two update sections inside run only when chkBulkConversion and their own box are
        ' both checked. Checking either inner box alone does nothing.
        If Me.chkBulkConversion.Checked = True Then

            If chkLfLegalUpdates.Checked = True Then
                GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim LF Legal Updates", _
                                                ConversionSections.AcclaimLegals.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
                Me.WriteLogEntry("Converting LF Legal Updates...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

                ' Logged under ConversionSections.AcclaimLegals, so its rows share a section value
                ' with the legals conversion and differ only in their comments.
                modMain.ConvertAcclaimLaserficheLegalUpdates(acAccess, destSQLConn)

                GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim LF Legal Updates", _
                                                    ConversionSections.AcclaimLegals.ToString(), EventType.End_Section.ToString().Replace("_", " "))
            End If

            If chkLFNotesUpdate.Checked = True Then
                GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim LF Note/Address Updates", _
                                                ConversionSections.AcclaimLegals.ToString(), EventType.Start_Section.ToString().Replace("_", " "))
                Me.WriteLogEntry("Converting LF Note/Address Updates...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

                ' Also logged under AcclaimLegals, and run after the legal updates when both inner
                ' boxes are checked.
                modMain.ConvertAcclaimLaserficheNoteAddressUpdates(acAccess, destSQLConn)

                GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim LF Note/Address Updates", _
                                                 ConversionSections.AcclaimLegals.ToString(), EventType.End_Section.ToString().Replace("_", " "))
            End If

        End If


        ' Related docs run after documents, parties, legals and the bulk updates.
        If Me.chkAcclaimRelated.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Related Docs", _
                                             ConversionSections.Related.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim related docs...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertAcclaimRelatedDocs(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim Related Docs", _
                                                ConversionSections.Related.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        If Me.chkAcclaimAlphaIndex.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Alpha Index", _
                                             ConversionSections.AcclaimAlphaIndex.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim Alpha Index...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim Alpha Index", _
                                                ConversionSections.AcclaimAlphaIndex.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' Marriage licenses and the applications below both log under
        ' ConversionSections.AcclaimMarriageLic.
        If chkAcclaimMarrLic.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Marriage Licenses", _
                                             ConversionSections.AcclaimMarriageLic.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim Marriage Licenses...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            modMain.ConvertAcclaimMarriageLicenses(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim Marriage Licenses", _
                                             ConversionSections.AcclaimMarriageLic.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        If chkMarrApps.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Marriage Applications", _
                                             ConversionSections.AcclaimMarriageLic.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim Marriage Applications...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            ' Uses acAccess like the licenses above. Only the comment text separates its rows from
            ' theirs in ConversionLog.
            modMain.ConvertAcclaimMarriageApplications(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Acclaim Marriage Applications", _
                                             ConversionSections.AcclaimMarriageLic.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' SplitImages takes no connection argument. When both boxes are checked it runs before
        ' ConvertAcclaimImages.
        If chkSplitImages.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Splitting Images", _
                                             ConversionSections.ImageSplits.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Splitting images...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")
            modMain.SplitImages()

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Splitting Images", _
                                             ConversionSections.ImageSplits.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        If chkImages.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim Images", _
                                             ConversionSections.AcclaimImages.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim images...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            ' Image conversion comes after all the record sections and after image splitting.
            modMain.ConvertAcclaimImages(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Converting Acclaim Images", _
                                             ConversionSections.AcclaimImages.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' Logged under ConversionSections.AcclaimImages, the same section value as the image
        ' conversion above.
        If chkAcclaimNoDateMarriages.Checked = True Then
            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Converting Acclaim No Date Marriages", _
                                             ConversionSections.AcclaimImages.ToString(), EventType.Start_Section.ToString().Replace("_", " "))

            Me.WriteLogEntry("Converting Acclaim No Date Marriages...[" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]")

            ' The records are converted before their images. The two calls run back to back under
            ' the one pair of start and end rows.
            modMain.ConvertAcclaimNoDateMarriage(acAccess, destSQLConn)
            modMain.ConvertAcclaimNoDateMarriageImages(acAccess, destSQLConn)

            GlobalMethods.WriteConversionLog(0, "", "", "", "", "", "Finished Converting Acclaim No Date Marriages", _
                                             ConversionSections.AcclaimImages.ToString(), EventType.End_Section.ToString().Replace("_", " "))
        End If

        ' EventType.End_Conversion becomes "End Conversion" once the underscore is replaced,
        ' matching the start row written before the sections.
        GlobalMethods.WriteConversionLog(0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, "End conversion", _
                                             ConversionSections.Conversion.ToString(), EventType.End_Conversion.ToString().Replace("_", " "))
        ' The trailing newlines are written to the text log before it is flushed and closed below.
        Me.WriteLogEntry("End conversion [" & Now.ToShortDateString() & " " & Now.ToLongTimeString() & "]" & Environment.NewLine & Environment.NewLine)

        ' Closing the StreamWriter also closes the FileStream under it, so mLogFileFileStream
        ' needs no separate close.
        mLogFileStreamWriter.Flush()
        mLogFileStreamWriter.Close()

        ' Each daily-recording writer has its own Try, so a failure closing the first still lets
        ' the second be flushed and closed.
        If chkLFDailyRecordings.Checked = True Then
            Try
                mDailyRecLogFileStreamWriter.Flush()
                mDailyRecLogFileStreamWriter.Close()

            Catch ex As Exception
                'do nothing, this is a blunt instrument to ensure the logs are closed
            End Try

            Try
                mDailyRecExistingLogFileStreamWriter.Flush()
                mDailyRecExistingLogFileStreamWriter.Close()

            Catch ex As Exception
                'do nothing, this is a blunt instrument to ensure the logs are closed

            End Try
        End If

        ' Built only after both text logs are closed, so the completion message follows the last
        ' log write.
        conversionStatus = New Status

        conversionStatus.UpdateMessage("Conversion complete!", True)

        ' The cursor and form state are restored before the connections are closed, which happens
        ' next.
        Me.Cursor = Cursors.Default
        Me.SetFormState(True)

        ' The ODBC connection is closed first, then the two OleDb sources. The destination goes
        ' last, after every section and log write that might use it has finished.
        If IsNothing(odbcConn) = False Then
            odbcConn.Close()
            odbcConn.Dispose()
        End If
        acclaimAccess.Close()
        acclaimAccess.Dispose()
        laserficheAccess.Close()
        laserficheAccess.Dispose()

        ' The destination is the first connection opened and the last closed, so it spans the
        ' whole run.
        destSQLConn.Close()
        destSQLConn.Dispose()
    End Sub

End Class
