Imports VelmeNex.StrataFrame.Business

''' <summary>
''' The link manager keeping Students and Courses together through Enrolments on the stand-in, as a
''' form wires it up: Ann takes Math and Art, Bob takes Art, Cid takes Bio, and nobody takes Chem.
''' </summary>
Public Class LinkManagerTests

    ''' <summary>
    ''' The objects are fields, so each test's new instance gets fresh business objects and a link
    ''' manager with nothing wired yet.
    ''' </summary>
    Private ReadOnly Students As New StudentsBO()
    Private ReadOnly Courses As New CoursesBO()
    Private ReadOnly Enrolments As New EnrolmentsBO()
    Private ReadOnly Links As New BusinessLayerLinkManager()

    Public Sub New()
        Fixtures.CreateTables()
        ' After the Customers and Orders reset, these tables are rebuilt so keys restart at 1.
        ' That gives students Ann 1, Bob 2 and Cid 3, and courses Math 1, Art 2, Bio 3 and Chem 4.
        ' The enrolments are 1 (1,1), 2 (1,2), 3 (2,2) and 4 (3,3).
        StandIn.Run("DROP TABLE IF EXISTS Enrolments", "DROP TABLE IF EXISTS Students", "DROP TABLE IF EXISTS Courses",
            "CREATE TABLE Students (stu_pk INT AUTO_INCREMENT PRIMARY KEY, stu_Name NVARCHAR(50) NOT NULL)",
            "CREATE TABLE Courses (crs_pk INT AUTO_INCREMENT PRIMARY KEY, crs_Title NVARCHAR(50) NOT NULL)",
            "CREATE TABLE Enrolments (enr_pk INT AUTO_INCREMENT PRIMARY KEY, enr_stu_pk INT NOT NULL, enr_crs_pk INT NOT NULL)",
            "INSERT INTO Students (stu_Name) VALUES ('Ann'), ('Bob'), ('Cid')",
            "INSERT INTO Courses (crs_Title) VALUES ('Math'), ('Art'), ('Bio'), ('Chem')",
            "INSERT INTO Enrolments (enr_stu_pk, enr_crs_pk) VALUES (1, 1), (1, 2), (2, 2), (3, 3)")
    End Sub

    ''' <summary>
    ''' Keys first, then the tables, the link first, as a form's Load does; then fills the students.
    ''' </summary>
    Private Sub Link(ByVal ParamArray StudentKeys() As Integer)
        Links.PrimaryKeyOnTable1 = {"stu_pk"} : Links.ForeignKeyToTable1 = {"enr_stu_pk"}
        Links.PrimaryKeyOnTable2 = {"crs_pk"} : Links.ForeignKeyToTable2 = {"enr_crs_pk"}
        Links.TableLink = Enrolments : Links.Table1 = Students : Links.Table2 = Courses
        ' The students are filled last, once everything is wired, so the link manager can fill
        ' Enrolments and then Courses from them.
        Students.FillByPrimaryKey(StudentKeys)
    End Sub

    Private Shared Function Keys(ByVal BO As BusinessLayer, ByVal Field As String) As String
        Dim Values As New List(Of String)
        ' The walk uses MoveFirst and MoveNext, so it visits only the rows currently shown, in
        ' order. It leaves BO on its last row and returns "" when BO has no rows.
        If BO.MoveFirst() Then
            Do
                Values.Add(CStr(BO(Field)))
            Loop While BO.MoveNext()
        End If
        Return String.Join(",", Values)
    End Function

    <Fact>
    Public Sub SavingTheLinkSavesANewStudentFirstAndTheLinkRowTakesTheServerKey()
        Link(1)
        ' Art becomes the current course, which a link row added for a new student will point at.
        Assert.True(Courses.NavigateToPrimaryKey(2))
        Links.AddNewLinkRowOnTable1Add = True
        Students.NewRow()
        Students("stu_Name") = "Eve"
        ' The new enrolment carries Eve's unsaved key, -1, and the current course, 2.
        Assert.Equal(-1, Enrolments("enr_stu_pk"))
        Assert.Equal(2, Enrolments("enr_crs_pk"))
        ' An enrolment marked deleted and not yet saved is passed over when keys are remapped.
        Assert.True(Enrolments.Seek("enr_crs_pk = 1"))
        Enrolments.DeleteCurrentRow(True)

        ' Saving only Enrolments must still insert Eve first. The queries check that her link now
        ' uses her server key, and that Ann's deleted Math enrolment is gone.
        Assert.Equal(Data.SaveUndoResult.Saved, Enrolments.Save())
        Assert.Equal(1L, CLng(StandIn.Run("SELECT COUNT(*) FROM Enrolments e JOIN Students s ON s.stu_pk = e.enr_stu_pk WHERE s.stu_Name = 'Eve' AND e.enr_crs_pk = 2")))
        Assert.Equal(0L, CLng(StandIn.Run("SELECT COUNT(*) FROM Enrolments WHERE enr_stu_pk = 1 AND enr_crs_pk = 1")))
    End Sub

    <Fact>
    Public Sub FillingStudentsFillsTheirEnrolmentsAndCoursesAndEachFillRunsByHand()
        Link(1)
        ' Ann's enrolments 1 and 2 bring in courses 1 and 2.
        Assert.Equal("1,2", Keys(Enrolments, "enr_pk"))
        Assert.Equal("1,2", Keys(Courses, "crs_pk"))

        Links.FillLinkOnTable1Fill = False
        Links.FillLinkOnTable2Fill = False
        Links.FillTable1OnLinkFill = False
        Courses.FillByPrimaryKey(2, 3)
        ' The enrolments of Art and Bio are 2 (1,2), 3 (2,2) and 4 (3,3). Students stay at 1
        ' because FillTable1OnLinkFill is off.
        Links.FillTableLink(False, True)
        Assert.Equal("2,3,4", Keys(Enrolments, "enr_pk"))
        Assert.Equal("1", Keys(Students, "stu_pk"))
        ' FillTable1 loads the students named by the enrolments loaded: 1, 2 and 3.
        Links.FillTable1()
        Assert.Equal("1,2,3", Keys(Students, "stu_pk"))
    End Sub

    <Fact>
    Public Sub MovingOneTableMovesTheOthersToTheLinkedRows()
        Link(1, 2, 3)
        Assert.True(Students.NavigateToPrimaryKey(2))
        ' Bob's only enrolment is 3, which points at Art (2).
        Assert.Equal(3, Enrolments("enr_pk"))
        Assert.Equal(2, Courses("crs_pk"))

        ' Row index 3 is enrolment 4, so Students and Courses follow to Cid and Bio.
        Assert.True(Enrolments.MoveAbsolute(3))
        Assert.Equal(3, Students("stu_pk"))
        Assert.Equal(3, Courses("crs_pk"))
        Assert.True(Students.MoveAbsolute(0))
        Assert.Equal(1, Enrolments("enr_pk"))
        Assert.Equal(1, Courses("crs_pk"))
    End Sub

    <Fact>
    Public Sub FilteringStudentsFiltersTheirEnrolmentsAndCoursesUntilCleared()
        Link(1, 2, 3)
        Links.FilterLinkOnTable1Filter = LinkManagerFilterTypeOptions.CurrentRecord
        Links.FilterTable2OnLinkFilter = LinkManagerFilterTypeOptions.All
        ' Ann, the first shown row, stays current. CurrentRecord limits enrolments to hers, and
        ' All shows the courses of every enrolment shown.
        Students.Filter = "stu_pk <> 3"
        Assert.Equal("1,2", Keys(Enrolments, "enr_pk"))
        Assert.Equal("1,2", Keys(Courses, "crs_pk"))
        ' The second change filters Courses again, and does not clear it.
        Students.Filter = "stu_pk = 2"
        Assert.Equal("3", Keys(Enrolments, "enr_pk"))
        Assert.Equal("2", Keys(Courses, "crs_pk"))

        Links.FilterLinkOnTable1Filter = LinkManagerFilterTypeOptions.None
        Links.FilterTable2OnLinkFilter = LinkManagerFilterTypeOptions.None
        ' The options are set to None first so that clearing does not set off fresh filters. Chem
        ' never appears because no enrolment loaded refers to it.
        Links.ClearFilters()
        Assert.Equal("1,2,3", Keys(Students, "stu_pk"))
        Assert.Equal("1,2,3,4", Keys(Enrolments, "enr_pk"))
        Assert.Equal("1,2,3", Keys(Courses, "crs_pk"))
    End Sub

    <Fact>
    Public Sub FilteringStudentsShowsTheEnrolmentsAndCoursesOfTheStudentNowCurrent()
        Link(1, 2, 3)
        Links.FilterLinkOnTable1Filter = LinkManagerFilterTypeOptions.CurrentRecord
        Links.FilterTable2OnLinkFilter = LinkManagerFilterTypeOptions.All
        Assert.True(Students.NavigateToPrimaryKey(2))
        ' Bob moves from the second row to the first; Cid takes the second.
        Students.Filter = "stu_pk >= 2"
        ' The enrolments follow Bob as the current student, not the row index he held before the
        ' filter.
        Assert.Equal(2, Students("stu_pk"))
        Assert.Equal("3", Keys(Enrolments, "enr_pk"))
        Assert.Equal("2", Keys(Courses, "crs_pk"))
    End Sub

    <Fact>
    Public Sub CreatesTheMissingLinkRowsOnceEach()
        Link(1, 2, 3)
        Assert.True(Students.NavigateToPrimaryKey(2))
        ' The pairs are Bob with loaded courses 1 to 3. He lacks Math and Bio, so two rows are
        ' added, giving 4 + 2 = 6.
        Links.CreateAllMissingLinkRecords(LinkManagerFilterTypeOptions.CurrentRecord, LinkManagerFilterTypeOptions.All)
        Assert.Equal(6, Enrolments.Count)
        Assert.True(Enrolments.Seek("enr_stu_pk = 2 AND enr_crs_pk = 3"))
        Links.CreateAllMissingLinkRecords()
        ' Over all 3 × 3 pairs, only (1,3), (3,1) and (3,2) are missing, so nine rows remain and
        ' no pair is doubled.
        Assert.Equal(9, Enrolments.Count)
    End Sub

    <Fact>
    Public Sub JoinsTheThreeTablesIntoOne()
        Link(1, 2)
        Dim Inner As DataTable = Links.CreateInnerJoinTable()
        ' The joined columns are named as table.field. The rows are enrolments 1 to 3 matched to
        ' Ann and Bob.
        Assert.Equal("Ann Math,Ann Art,Bob Art", String.Join(",", Inner.Rows.Cast(Of DataRow).Select(Function(Row) Row("Students.stu_Name") & " " & Row("Courses.crs_Title"))))

        Links.FillLinkOnTable2Fill = False
        Courses.FillByPrimaryKey(1, 2, 3, 4)
        Dim Outer As DataTable = Links.CreateFullOuterJoinTable(False, True, False)
        ' The enrolments are left as they were, so the 3 matched rows plus unmatched Bio and Chem
        ' make 5.
        Assert.Equal(5, Outer.Rows.Count)
        Assert.Equal(1, Outer.Select("[Courses.crs_Title] = 'Chem' AND [Students.stu_Name] IS NULL").Length)
    End Sub

    <Fact>
    Public Sub FillingBeforeTheKeysAreSetIsRefused()
        Links.TableLink = Enrolments : Links.Table1 = Students : Links.Table2 = Courses
        ' Here the tables are wired but no keys are set, and the fill throws, naming the missing
        ' PrimaryKeyOnTable1.
        Dim Refused = Assert.Throws(Of BusinessLayerException)(Sub() Students.FillByPrimaryKey(1))
        Assert.Contains("PrimaryKeyOnTable1", Refused.Message)
    End Sub

End Class

''' <summary>
''' The Students table.
''' </summary>
Public Class StudentsBO
    Inherits TableBO

    Public Sub New()
        ' stu_pk is first, so it is the key.
        MyBase.New("Students", "stu_pk", "stu_Name")
    End Sub
End Class

''' <summary>
''' The Courses table.
''' </summary>
Public Class CoursesBO
    Inherits TableBO

    Public Sub New()
        MyBase.New("Courses", "crs_pk", "crs_Title")
    End Sub
End Class

''' <summary>
''' The Enrolments table: a student taking a course.
''' </summary>
Public Class EnrolmentsBO
    Inherits TableBO

    Public Sub New()
        ' enr_pk is the key, and both link columns end in _pk, so they are typed INT.
        MyBase.New("Enrolments", "enr_pk", "enr_stu_pk", "enr_crs_pk")
    End Sub
End Class
