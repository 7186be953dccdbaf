Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports PriraRel

''' <summary>
''' Births, deaths, marks and brands, and their images: the per-row routines driven with rows shaped
''' as the source tables, in add mode and in update mode, writing to the stand-in.
''' </summary>
Public Class BirthDeathTests

    Private ReadOnly form As frmMain = PriraRel.My.MyProject.Forms.frmMain

    ''' <summary>
    ''' A table of the named columns (comma separated) holding the given rows.
    ''' </summary>
    Private Shared Function Table(ByVal sColumns As String, ByVal ParamArray rows As Object()()) As DataTable
        Dim dt As New DataTable()
        For Each sName As String In sColumns.Split(","c)
            dt.Columns.Add(sName.Trim(), GetType(Object))
        Next
        For Each values As Object() In rows
            dt.Rows.Add(values)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Hands each row to the routine with one shared log list, in add mode or in update mode.
    ''' </summary>
    Private Sub Drive(ByVal bAdd As Boolean, ByVal dt As DataTable, ByVal process As Action(Of IDataReader, List(Of ConversionLog)))
        Dim logs As New List(Of ConversionLog)
        form.radAddDocs.Checked = bAdd
        form.radUpdateDocs.Checked = Not bAdd
        Try
            Using reader As DataTableReader = dt.CreateDataReader()
                While reader.Read()
                    process(reader, logs)
                End While
            End Using
        Finally
            form.radUpdateDocs.Checked = False
            form.radAddDocs.Checked = True
        End Try
    End Sub

    ''' <summary>
    ''' Adds an instrument of this name (and code); returns its id.
    ''' </summary>
    Private Shared Function AddInstrument(ByVal con As SqlConnection, ByVal sName As String) As Integer
        Using cmd As New SqlCommand("INSERT INTO Instruments (InstrumentName, Code) VALUES (@name, @name)", con)
            cmd.Parameters.AddWithValue("@name", sName)
            cmd.ExecuteNonQuery()
        End Using
        Return GlobalMethods.GetInstID(con, sName)
    End Function

    Private Const INSTRUMENTS As String = "SELECT DocID, InstrumentId, Book, Page, VolCert FROM DocumentInstruments"
    Private Const LOGS As String = "SELECT DocID, DocNumber, Type, Comment FROM ConversionLog ORDER BY LogId"
    Private Shared ReadOnly sDefaultDateLog As String = "|Invalid Date|Recording date empty or before " & modMain.DEFAULT_DATE_TIME.ToShortDateString() & ", default date used"

    ''' <summary>
    ''' Update mode finds the birth document in the BIRTH department (here not department 4) and
    ''' takes the instrument's book, page and volume from the birth columns.
    ''' </summary>
    <Fact>
    Public Sub BirthUpdateTakesTheBirthBookPageAndVolume()
        modMain.birthRecNumField = "RecordNo" : modMain.birthLastNameField = "Surname"
        modMain.birthDocBookField = "Book" : modMain.birthDocPageField = "Page" : modMain.birthDocVolCertField = "Volume"
        AcclaimSectionTests.WithDestination(Sub(con)
            Dim iInstID As Integer = AddInstrument(con, "BIRTH CERTIFICATE")
            Dim process As Action(Of IDataReader, List(Of ConversionLog)) = Sub(r, logs) modMain.ProcessBirth(r, con, New Status(0), logs)
            Drive(True, Table("RecordNo, Book, Page, Volume, Surname", {"B-1", "1", "2", "3", "DOE"}), process)
            Drive(False, Table("RecordNo, Book, Page, Volume, Surname", {"B-1", "11", "12", "13", "ROE"}), process)

            Dim iDocID As Integer = GlobalMethods.GetDocID(con, "B-1", GlobalMethods.GetDepartmentID(con, modMain.BIRTH_DEPT_NAME))
            Assert.Equal({iDocID & "|" & iInstID & "|11|12|13"}, AcclaimSectionTests.Rows(con, INSTRUMENTS))
            Assert.Equal({iDocID & "|Birth|ROE"}, AcclaimSectionTests.Rows(con, "SELECT DocID, RecordType, LastName FROM BirthAndDeath"))
        End Sub)
    End Sub

    ''' <summary>
    ''' An empty document type takes the DEATH CERTIFICATE instrument; update mode takes the
    ''' instrument's book, page and volume from the death columns, and its log entries are stored
    ''' under the document.
    ''' </summary>
    <Fact>
    Public Sub DeathTakesTheDefaultInstrumentAndOnUpdateTheDeathBookPageAndVolume()
        modMain.deathDocNumField = "RecordNo" : modMain.deathDocTypeField = "Document" : modMain.deathLastNameField = "DeceasedLastName"
        modMain.deathDOBField = "DateOfBirth"
        modMain.deathDocBookField = "Book" : modMain.deathDocPageField = "Page" : modMain.deathDocVolCertField = "Volume"
        AcclaimSectionTests.WithDestination(Sub(con)
            Dim iInstID As Integer = AddInstrument(con, "DEATH CERTIFICATE")
            Dim process As Action(Of IDataReader, List(Of ConversionLog)) = Sub(r, logs) modMain.ProcessDeath(r, con, New Status(0), logs)
            Const COLUMNS As String = "RecordNo, Document, Book, Page, Volume, DeceasedLastName, DateOfBirth"
            Drive(True, Table(COLUMNS, {"D-1", "", "1", "2", "3", "DOE", DBNull.Value}), process)
            Drive(False, Table(COLUMNS, {"D-1", "", "11", "12", "13", "ROE", "NOT A DATE"}), process)

            Dim iDocID As Integer = GlobalMethods.GetDocID(con, "D-1", GlobalMethods.GetDepartmentID(con, "Real Estate"))
            Assert.Equal({iDocID & "|" & iInstID & "|11|12|13"}, AcclaimSectionTests.Rows(con, INSTRUMENTS))
            Assert.Equal({iDocID & "|Death|ROE"}, AcclaimSectionTests.Rows(con, "SELECT DocID, RecordType, LastName FROM BirthAndDeath"))
            Assert.Equal({iDocID & "|D-1" & sDefaultDateLog, iDocID & "|D-1" & sDefaultDateLog, iDocID & "|D-1|Invalid Date|Invalid Date in field DateOfBirth"}, AcclaimSectionTests.Rows(con, LOGS))
        End Sub)
    End Sub

    ''' <summary>
    ''' Empty file and transfer dates store no custom value and do not stop the ones after them;
    ''' update mode takes the instrument's book from the brand column; a brand with no document
    ''' stores no custom value; the log entries are stored.
    ''' </summary>
    <Fact>
    Public Sub BrandsStoreCustomFieldsOnlyForTheirDocument()
        modMain.brandsDocNumField = "DocNo" : modMain.brandsBookField = "BrandBook" : modMain.brandsInstrumentTypeName = "BRAND"
        modMain.brandsFileDateField = "FileDate" : modMain.brandsTransferDateField = "TransferDate" : modMain.brandsAnimalTypeField = "AnimalType"
        For Each sField As String In {"brandsBrandNameField", "brandsLetterFieldName", "brandsNumbersFieldName", "brandsCharacterFieldName", "brandsRanchFieldName",
                                      "brandsTransferredToFieldName", "brandsTransferredFromFieldName", "brandsAnimalSexField", "brandsEarMarkField",
                                      "brandsSide1Field", "brandsSide2Field", "brandsLocation1FieldName", "brandsLocation2FieldName"}
            GetType(modMain).GetField(sField).SetValue(Nothing, "Unused")
        Next
        AcclaimSectionTests.WithDestination(Sub(con)
            Dim iInstID As Integer = AddInstrument(con, "BRAND")
            Dim process As Action(Of IDataReader, List(Of ConversionLog)) = Sub(r, logs) modMain.ProcessMarksNBrands(r, con, New Status(0), logs)
            Const COLUMNS As String = "DocNo, BrandBook, FileDate, TransferDate, AnimalType, Unused"
            Drive(True, Table(COLUMNS, {"B-1", "5", "", "", "COW", DBNull.Value}), process)
            Drive(False, Table(COLUMNS, {"B-1", "6", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value},
                                        {"B-404", "7", DBNull.Value, DBNull.Value, "HORSE", DBNull.Value}), process)

            Dim iDocID As Integer = GlobalMethods.GetDocID(con, "B-1", GlobalMethods.GetDepartmentID(con, modMain.BRAND_DEPT_NAME))
            Assert.Equal({iDocID & "|COW"}, AcclaimSectionTests.Rows(con, "SELECT DocID, FieldValue FROM CustomFieldValues"))
            Assert.Equal({iDocID & "|" & iInstID & "|6||NULL"}, AcclaimSectionTests.Rows(con, INSTRUMENTS))
            Assert.Equal({iDocID & "|B-1" & sDefaultDateLog, iDocID & "|B-1" & sDefaultDateLog, "0|B-404|Invalid_Entry|Unable to find document docId to do update", "0|B-404" & sDefaultDateLog},
                         AcclaimSectionTests.Rows(con, LOGS))
        End Sub)
    End Sub

    ''' <summary>
    ''' The TIFF files of the source folder are listed for the loop; a folder without any stores
    ''' nothing. (Under Mono, GDI+ cannot open the "\"-joined path the routine builds for a file.)
    ''' </summary>
    <Fact>
    Public Sub BirthAndDeathImagesOfAnEmptySourceFolderStoreNothing()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "BirthDeathTests" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sRoot, "BD"))
        form.txtAcclaimSrcImages.Text = sRoot
        Try
            AcclaimSectionTests.WithDestination(Sub(con)
                modMain.ProcessBDImages(Nothing, con, New SqlCommand(), "BD", "", GlobalMethods.CopyOrMoveImage.Move, New List(Of ConversionLog))
                Assert.Empty(AcclaimSectionTests.Rows(con, "SELECT * FROM Images"))
            End Sub)
        Finally
            form.txtAcclaimSrcImages.Text = ""
            Directory.Delete(sRoot, True)
        End Try
    End Sub

End Class
