Imports System.Windows.Forms
Imports KG_DelDupe

''' <summary>
''' KG-DelDupe: the run of btnExec_Click, step by step through DelDupeForm's own copyFile2Mdb,
''' cleanData and saveDataToFileSQLite on a form made as the program makes it.
''' </summary>
Public Class DelDupeTests
    Implements IDisposable

    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly form As New DelDupeForm()
    Private ReadOnly db As String = Path.Combine(folder, "kgdd.tmp")

    Public Sub New()
        ' KG-DelDupe.exe gets len_max registered as the entry program; here xunit is the entry.
        System.Data.SQLite.SQLiteFunction.RegisterFunction(GetType(DelDupeForm).Assembly.GetType("KG_DelDupe.len_max"))
        File.Copy(Path.Combine(ProgramFolder(), "kgdd.bin"), db)
        SetMember(form, "sFileMdb", db)
        SetMember(form, "bIsWorking", True)
        Ctl(Of ComboBox)(form, "cmbFormat").SelectedIndex = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' DelDupeForm_Load never ran, so the form's own Dispose (which saves .dd.bin) is not called.
        GC.SuppressFinalize(form)
    End Sub

    Private Sub Check(ByVal ParamArray names As String())
        For Each n As String In {"chkName", "chkAddress", "chkTel", "chkFax", "chkMail"}
            Ctl(Of CheckBox)(form, n).Checked = names.Contains(n)
        Next
    End Sub

    Private Sub Load(ByVal ParamArray files As String())
        For Each f As String In files
            CallPrivate(form, "copyFile2Mdb", f)
        Next
    End Sub

    Private Function SaveToOne() As String()
        Dim out As String = Path.Combine(folder, "out.csv")
        CallPrivate(form, "saveDataToFileSQLite", out, False, False)
        Return File.ReadAllLines(out, Encoding.Default)
    End Function

    Private Function Row(ByVal name As String, ByVal tel As String, ByVal fax As String, ByVal address As String, Optional ByVal genre As String = "") As String
        Return String.Format("{0},{1},,{2},100-0001,{3},,,,,""{4}"",", name, tel, fax, address, genre)
    End Function

    <Fact>
    Sub OneFile_MergesEachGroupIntoOneRow()
        Dim a As String = WriteList(folder, "a.csv", Row("山田商店", "03-1234-5678", "0120-000-000", "東京都", "食品"),
                                    Row("港屋", "045-222-3333", "", "横浜市"))
        Dim b As String = WriteList(folder, "b.csv", Row("山田商店", "", "03-1234-5679", "東京都", "食品,雑貨"))
        Check("chkName", "chkAddress")
        Load(a, b)
        CallPrivate(form, "cleanData")
        Dim lines As String() = SaveToOne()
        Assert.Equal(2, lines.Length)
        Assert.Equal("""山田商店"",""03-1234-5678"","""",""03-1234-5679"",""100-0001"",""東京都"","""","""","""","""",""食品,雑貨"",""""", lines(0))
        Assert.StartsWith("""港屋"",""045-222-3333""", lines(1))
    End Sub

    <Fact>
    Sub ToOriginalFiles_KeepsDuplicatesAcrossFilesUnlessAskedNotTo()
        Dim a As String = WriteList(folder, "a.csv", Row("山田商店", "03-1234-5678", "", "東京都"), Row("山田商店", "03-1234-5678", "", "東京都"))
        Dim b As String = WriteList(folder, "b.csv", Row("山田商店", "03-1234-5678", "", "東京都"))
        Check("chkTel")
        Ctl(Of RadioButton)(form, "rbToOriginal").Checked = True
        Ctl(Of CheckBox)(form, "chkDelAllDupe").Checked = False
        Load(a, b)
        CallPrivate(form, "cleanData")
        Dim outDir As String = Path.Combine(folder, "out")
        Directory.CreateDirectory(outDir)
        For Each f As String In {a, b}
            CallPrivate(form, "saveDataToFileSQLite", f, outDir, False, True)
        Next
        Assert.Single(File.ReadAllLines(Path.Combine(outDir, "a.csv")))
        Assert.Single(File.ReadAllLines(Path.Combine(outDir, "b.csv")))

        Ctl(Of CheckBox)(form, "chkDelAllDupe").Checked = True
        CallPrivate(form, "cleanData")
        CallPrivate(form, "saveDataToFileSQLite", b, outDir, False, True)
        Assert.Empty(File.ReadAllLines(Path.Combine(outDir, "b.csv")))
    End Sub

    <Fact>
    Sub DatabaseFailsToOpenWhileWriting_RetryWritesTheFile()
        Dim a As String = WriteList(folder, "a.csv", Row("山田商店", "03-1234-5678", "", "東京都"))
        Load(a)
        Dim outDir As String = Path.Combine(folder, "out")
        Directory.CreateDirectory(outDir)
        SetMember(form, "sFileMdb", Path.Combine(folder, "missing", "kgdd.tmp"))
        Using New DialogAnswerer(Sub(f)
                                     SetMember(form, "sFileMdb", db)
                                     Press("Retry")(f)
                                 End Sub)
            CallPrivate(form, "saveDataToFileSQLite", a, outDir, False, True)
        End Using
        Assert.Single(File.ReadAllLines(Path.Combine(outDir, "a.csv")))
    End Sub

    <Fact>
    Sub ReadingFailsInTheDatabase_TheErrorShows_NoRowIsCounted()
        Query(db, "create trigger refuse before insert on t_data when new.tel='045-222-3333' begin select raise(abort, 'refused'); end")
        Dim a As String = WriteList(folder, "a.csv", Row("山田商店", "03-1234-5678", "", "東京都"), Row("港屋", "045-222-3333", "", "横浜市"))
        Using d As New DialogAnswerer(Press("Cancel"))
            Assert.False(CBool(CallPrivate(form, "copyFile2Mdb", a)))
            Assert.Single(d.Seen)
        End Using
        Assert.Equal(0, GetMember(form, "nTarget"))
    End Sub

    <Fact>
    Sub NewsLabelClickedBeforeTheMessagesArrive_DoesNothing()
        Dim label As LinkLabel = Ctl(Of LinkLabel)(form, "llbMessage")
        CallPrivate(form, "llbMessage_LinkClicked", label, New LinkLabelLinkClickedEventArgs(label.Links(0)))
        Assert.True(label.LinkVisited)
    End Sub

    <Fact>
    Sub Formats1And2_LockCriteriaAndWriteNameTelOrTelOnly()
        Dim list As String = WriteList(folder, "np.csv", "山田商店,03-1234-5678,メモ", "山田商店,03-1234-5678")
        Dim cmb As ComboBox = Ctl(Of ComboBox)(form, "cmbFormat")
        Check("chkName", "chkAddress", "chkTel", "chkFax", "chkMail")
        cmb.SelectedIndex = 1
        Assert.False(Ctl(Of CheckBox)(form, "chkAddress").Checked)
        Assert.False(Ctl(Of CheckBox)(form, "chkAddress").Enabled)
        Assert.True(Ctl(Of CheckBox)(form, "chkName").Checked)
        Load(list)
        CallPrivate(form, "cleanData")
        Assert.Equal({"""山田商店"",""03-1234-5678"""}, SaveToOne())

        cmb.SelectedIndex = 2
        Assert.False(Ctl(Of CheckBox)(form, "chkName").Checked)
        Assert.True(Ctl(Of CheckBox)(form, "chkTel").Enabled)
        CallPrivate(form, "cleanData")
        Assert.Equal({"""03-1234-5678"""}, SaveToOne())
    End Sub
    <Fact>
    Sub NoCriterion_JoinsTheFilesIntoTheChosenFile()
        Dim a As String = WriteList(folder, "a.csv", "山田商店,03-1234-5678")
        Dim b As String = WriteList(folder, "b.csv", "山田商店,03-1234-5678", "港屋,045-222-3333")
        Check()
        Ctl(Of ListBox)(form, "listBoxFiles").Items.AddRange({a, b})
        Dim out As String = Path.Combine(folder, "joined.csv")
        Using New DialogAnswerer(SaveAs(out))
            CallPrivate(form, "btnExec_Click", form, EventArgs.Empty)
        End Using
        Assert.Equal(File.ReadAllBytes(a).Concat(File.ReadAllBytes(b)), File.ReadAllBytes(out))
    End Sub

    <Fact>
    Sub StopDuringARun_ReadsNoMoreRows()
        Dim list As String = WriteList(folder, "a.csv", "山田商店,03-1234-5678", "港屋,045-222-3333")
        CallPrivate(form, "disableForm")
        CallPrivate(form, "btnExec_Click", form, EventArgs.Empty)
        Assert.True(CBool(GetMember(form, "bStop")))
        Load(list)
        Assert.Empty(Query(db, "select id_data from t_data"))
    End Sub

    <Fact>
    Sub CalledByGetFax_MergesTheCallersDatabase()
        Dim callerDb As String = Path.Combine(folder, "kggf3.tmp")
        File.Copy(Path.Combine(ProgramFolder(), "kggf.bin"), callerDb)
        SetMember(form, "sFileMdb", callerDb)
        Load(WriteList(folder, "a.csv", Row("山田商店", "03-1234-5678", "", "東京都"), Row("山田商店", "03-1234-5678", "03-1234-5679", "東京都")))
        SetMember(form, "bIsCalledGetFax", True)
        Check("chkName", "chkAddress")
        CallPrivate(form, "btnExec_Click", form, EventArgs.Empty)
        Assert.Equal({"1", "03-1234-5679"}, Query(callerDb, "select flag_save, fax from t_data order by id_data")(0))
        Assert.Equal("0", Query(callerDb, "select flag_save from t_data order by id_data")(1)(0))
    End Sub

    <Fact>
    Sub Layouts_ByFieldCount_FillTheRightColumns()
        Load(WriteList(folder, "eleven.csv", "A,03-1111-2222,FAX専用,100,住所,i,s,m,c,g,map", "B,03-3333-4444,FAX兼用,100,住所,i,s,m,c,g,map",
                       "C,03-5555-6666,,100,住所,i,s,m,c,g,map"))
        Load(WriteList(folder, "wide.csv", "D,03-7777-8888,,03-7777-8889,100,住所,i,s,m,c,g,map,x,y"))
        Load(WriteList(folder, "two.csv", "E,03-9999-0000"))
        Dim rows As List(Of String()) = Query(db, "select name, tel, fax, has_fax, status, others, MapURL from t_data order by id_data")
        Assert.Equal({"A", "", "03-1111-2222", "1", "0", "", "map"}, rows(0))
        Assert.Equal({"B", "03-3333-4444", "03-3333-4444", "1", "1", "", "map"}, rows(1))
        Assert.Equal({"C", "03-5555-6666", "", "0", "1", "", "map"}, rows(2))
        Assert.Equal({"D", "03-7777-8888", "03-7777-8889", "1", "1", "x" & vbTab & "y", "map"}, rows(3))
        Assert.Equal({"E", "03-9999-0000", "", "0", "1", "", ""}, rows(4))
        ' Format 0 writes the twelve columns only; the extra fields kept in others are not written.
        Assert.Equal(12, SaveToOne()(3).Split(","c).Length)
    End Sub

    <Fact>
    Sub Merge_Keeps0120FaxWhenTheGroupHasNoOtherFax_AndTheLongestGenre()
        Load(WriteList(folder, "a.csv", Row("A", "03-1", "0120-111-111", "X", "ab"), Row("A", "03-1", "", "X", "xyz"), Row("A", "03-1", "", "X", "pqr")))
        Check("chkName")
        CallPrivate(form, "cleanData")
        Dim merged As String() = Query(db, "select fax, genre, flag_save from t_data where flag_save=1").Single()
        Assert.Equal({"0120-111-111", "xyz", "1"}, merged)
    End Sub
    <Fact>
    Sub SettingsDefaultOnFirstStart_SavedOnCloseAndRestored()
        Dim file As String = Path.Combine(Application.StartupPath, ".dd.bin")
        IO.File.Delete(file)
        Try
            Dim first As New DelDupeForm()
            CallPrivate(first, "DelDupeForm_Load", first, EventArgs.Empty)
            Assert.True(Ctl(Of CheckBox)(first, "chkName").Checked AndAlso Ctl(Of CheckBox)(first, "chkAddress").Checked)
            Assert.True(Ctl(Of RadioButton)(first, "rbToOneFile").Checked)
            Ctl(Of CheckBox)(first, "chkTel").Checked = True
            Ctl(Of RadioButton)(first, "rbToOriginal").Checked = True
            first.Dispose()
            Dim second As New DelDupeForm()
            CallPrivate(second, "DelDupeForm_Load", second, EventArgs.Empty)
            Assert.True(Ctl(Of CheckBox)(second, "chkTel").Checked)
            Assert.True(Ctl(Of RadioButton)(second, "rbToOriginal").Checked)
            second.Dispose()
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Sub FileList_AcceptsCsvAndTxtOnly_ResetClears()
        Dim list As ListBox = Drop(form, "/tmp/a.csv", "/tmp/b.TXT", "/tmp/c.doc")
        Assert.Equal({"/tmp/a.csv", "/tmp/b.TXT"}, list.Items.Cast(Of String)())
        Assert.Equal(" CSV以外はドロップできません", Ctl(Of StatusBar)(form, "stStatus").Text)
        CallPrivate(form, "btnReset_Click", form, EventArgs.Empty)
        Assert.Empty(list.Items)
    End Sub
End Class
