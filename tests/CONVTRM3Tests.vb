' Run inside stubs/drives.sh with an empty folder as drive C (/C), under Xvfb; each test makes its
' own application folders there.
Public Class CONVTRM3Tests
    ''' <summary>
    ''' Left returns the whole name when it is 15 characters or fewer; the INI lines built below use
    ''' this value as this computer's key in [Terminals].
    ''' </summary>
    Private Shared ReadOnly Comp As String = Left(Environment.MachineName, 15)

    Private Shared Function Part(Of T As Control)(ByVal F As Form, ByVal Name As String) As T
        ' The Controls indexer looks a control up by its Name, and CType then casts it to the type
        ' the caller asks for.
        Return CType(F.Controls(Name), T)
    End Function

    Private Shared Function App(ByVal Name As String, ByVal Ini As String) As String
        ' CreateDirectory makes every missing level and does nothing if the folder already exists,
        ' so nested names such as "BUSCA/Lower/INNER" work.
        Directory.CreateDirectory("/C/" & Name)
        File.WriteAllText("/C/" & Name & "/SIMA.INI", Ini)
        ' The trailing backslash after a slash path matches the form the program's list entries
        ' take, such as "/C/LANG\" in the language test.
        Return "/C/" & Name & "\"
    End Function

    Private Shared Function Names(ByVal Folder As String) As String()
        ' Only file names are taken, not subfolders, and they are sorted so comparisons do not
        ' depend on directory order.
        Return Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N).ToArray()
    End Function

    ' Puts Folder in the list, selects it and presses Enter on it, while a timer closes each message
    ' box the program opens as a user pressing OK would; returns how many boxes were closed.
    Private Shared Function Convert(ByVal Folder As String) As Integer
        Dim Boxes As Integer = 0
        Dim F As New CONVTRM3
        F.Show()
        Dim List = Part(Of ListBox)(F, "SimaList")
        ' Items.Add returns the new item's index, so the added folder becomes the selected one.
        List.SelectedIndex = List.Items.Add(Folder)
        Using Closer As New Timer With {.Interval = 300}
            AddHandler Closer.Tick, Sub()
                                        ' The newest open form is taken to be the message box;
                                        ' when it is F itself, no box is open and the tick is
                                        ' ignored.
                                        Dim Box = Application.OpenForms(Application.OpenForms.Count - 1)
                                        If Box IsNot F Then
                                            Box.Close()
                                            Boxes += 1
                                        End If
                                    End Sub
            Closer.Start()
            Try
                ' Chr(13) is Enter, and the handler is called directly; the timer keeps ticking
                ' while each box waits, so the call can return.
                F.SimaList_KeyPress(List, New KeyPressEventArgs(Chr(13)))
            Finally
                ' Closing in Finally ensures a failed conversion does not leave the form open for
                ' the next test.
                F.Close()
            End Try
        End Using
        Return Boxes
    End Function

    <Fact>
    Public Sub StartOpensLanguageList()
        Dim Seen As String = ""
        Using Look As New Timer With {.Interval = 500}
            AddHandler Look.Tick, Sub()
                                      ' Stopping first makes the handler act only once, even if a
                                      ' later tick would come while it is still running.
                                      Look.Stop()
                                      Dim F = Application.OpenForms(0)
                                      Dim Langs = Part(Of ListBox)(F, "SelIdioma")
                                      Seen = String.Join(",", Langs.Items.Cast(Of String)) & " " & Langs.SelectedIndex & " " &
                                          Langs.Visible & Part(Of ListBox)(F, "SimaList").Visible & Part(Of TextBox)(F, "Text1").Visible
                                      F.Close()
                                  End Sub
            Look.Start()
            ' Runs the program's entry point with an empty argument list; the timer reads the
            ' first form and then closes it.
            GetType(CONVTRM3).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
        End Using
        ' Four languages, the first selected, and only the language list visible.
        Assert.Equal("CATALÀ,GALEGO,ARANÉS,CASTELLANO 0 TrueFalseFalse", Seen)
    End Sub

    <Fact>
    Public Sub LanguageChoiceSetsTitleAndListsApplications()
        App("LANG", "")
        Dim Titles As New List(Of String)
        For Index = 0 To 3
            Dim F As New CONVTRM3
            F.Show()
            Dim Langs = Part(Of ListBox)(F, "SelIdioma")
            ' Index runs 0 to 3, and each value should give its own title in the order of the
            ' expected array.
            Langs.SelectedIndex = Index
            F.SelIdioma_KeyPress(Langs, New KeyPressEventArgs(Chr(13)))
            Assert.True(Part(Of ListBox)(F, "SimaList").Visible)
            Assert.Contains("/C/LANG\", Part(Of ListBox)(F, "SimaList").Items.Cast(Of String))
            Titles.Add(F.Text)
            F.Close()
        Next
        Assert.Equal({"SELECCIONEU_DIRECTORI_APLICACIÓ", "SELECCIONE_DIRECTÓRIO_APLICAÇOM",
                      "SELECCIONATZ_DIRECTÒRI_APLICACION", "SELECCIONE_DIRECTORIO_APLICACION"}, Titles)
    End Sub

    <Fact>
    Public Sub SearchListsApplicationFoldersAndShortensLongPaths()
        App("BUSCA/Lower", "")
        App("BUSCA/Lower/INNER", "")
        App("BUSCA/NONE/DEEP", "")
        Dim F As New CONVTRM3
        F.Show()
        F.Busca("/C/BUSCA/", "SIMA.INI")
        ' The expected list has LOWER but not INNER, and NONE/DEEP but not NONE, so entries are
        ' upper-cased, a folder below a listed one is not added, and a folder without SIMA.INI is
        ' only searched through.
        Assert.Equal({"/C/BUSCA/LOWER\", "/C/BUSCA/NONE/DEEP\"},
                     Part(Of ListBox)(F, "SimaList").Items.Cast(Of String).OrderBy(Function(N) N))
        Dim Longer = "/C/BUSCA/" & New String("X"c, 60) & "\"
        F.Busca(Longer, "SIMA.INI")
        ' Longer is 9 + 60 + 1 = 70 characters, so Text1 must hold 30 + 3 + 32 = 65.
        Assert.Equal(Left(Longer, 30) & "..." & Right(Longer, 32), Part(Of TextBox)(F, "Text1").Text)
        F.Close()
    End Sub

    <Fact>
    Public Sub ConversionCopiesOldFolderAndLinksKeysOnce()
        ' This computer maps to PC01, which points at OLD\, and MaxTerm is 2, so the conversion is
        ' expected to use terminal 3.
        Dim Nom = App("CONV", "[Terminals]" & vbCrLf & "MaxTerm=2" & vbCrLf & Comp & "=PC01" & vbCrLf & "PC01=OLD\" & vbCrLf)
        Directory.CreateDirectory("/C/CONV/OLD")
        File.WriteAllText("/C/CONV/OLD/PRINTER.CFG", "P")
        File.WriteAllText("/C/CONV/OLD/EXTRA.DAT", "E")
        ' Enter with no folder selected converts nothing.
        Using F As New CONVTRM3
            ' The form is never shown and nothing is selected, so this call must not create or
            ' change anything.
            F.SimaList_KeyPress(Part(Of ListBox)(F, "SimaList"), New KeyPressEventArgs(Chr(13)))
        End Using
        Assert.Equal(1, Convert(Nom))
        Assert.Equal({"EXTRA.DAT", "PRINTER.CFG"}, Names("/C/CONV/TERM/3"))
        Dim Ini = File.ReadAllText("/C/CONV/SIMA.INI")
        ' MaxTerm goes from 2 to 3, PC01 is repointed to TERM\3\, and Term3 is added with this
        ' computer's name.
        Assert.Equal({"[Terminals]", "MaxTerm=3", Comp & "=PC01", "PC01=TERM\3\", "Term3=" & Comp}, Ini.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Equal(1, Convert(Nom))
        ' A second run still shows one box but leaves the INI byte for byte the same.
        Assert.Equal(Ini, File.ReadAllText("/C/CONV/SIMA.INI"))
    End Sub

    <Fact>
    Public Sub ListedComputerGetsItsTerminalBack()
        ' Term2 already names this computer, so terminal 2 is reused and MaxTerm stays 2.
        Dim Nom = App("AGAIN", "[Terminals]" & vbCrLf & "MaxTerm=2" & vbCrLf & "Term2=" & Comp & vbCrLf & Comp & "=PC01" & vbCrLf & "PC01=OLD\" & vbCrLf)
        Directory.CreateDirectory("/C/AGAIN/OLD")
        Convert(Nom)
        Assert.True(Directory.Exists("/C/AGAIN/TERM/2"))
        Assert.Equal({"[Terminals]", "MaxTerm=2", "Term2=" & Comp, Comp & "=PC01", "PC01=TERM\2\"}, File.ReadAllLines("/C/AGAIN/SIMA.INI"))
    End Sub

    <Fact>
    Public Sub OldConfigurationInApplicationFolderCopiesNamedFilesOnly()
        App("SELF", "[Terminals]" & vbCrLf & Comp & "=PC01" & vbCrLf & "PC01=\C\SELF\" & vbCrLf)
        File.WriteAllText("/C/SELF/PRINTER.CFG", "P")
        File.WriteAllText("/C/SELF/EXTRA.DAT", "E")
        ' PC01 names the application folder itself, and with no MaxTerm line the new terminal is
        ' 1.
        Convert("\C\SELF\")
        ' EXTRA.DAT is left out, unlike in the copy from OLD, when the old files sit in the
        ' application folder.
        Assert.Equal({"PRINTER.CFG"}, Names("/C/SELF/TERM/1"))
    End Sub

    <Fact>
    Public Sub NoOldConfigurationWritesNothing()
        Dim Nom = App("NONE", "[Terminals]" & vbCrLf & "MaxTerm=1" & vbCrLf)
        Environment.SetEnvironmentVariable("TERM", Nothing)
        ' MacAddr's boxes come before the closing message.
        Assert.True(Convert(Nom) >= 2)
        Assert.Equal("[Terminals]" & vbCrLf & "MaxTerm=1" & vbCrLf, File.ReadAllText("/C/NONE/SIMA.INI"))
        Assert.False(Directory.Exists("/C/NONE/TERM"))
    End Sub

    <Fact>
    Public Sub DirMakeMakesMissingLevels()
        Directory.CreateDirectory("/C/MAKE")
        ' The MkDir in stubs raises 75 for an existing folder, and DirMake must still return 0
        ' while creating A and then B.
        Assert.Equal(0, CInt(New CONVTRM3().DirMake("/C/MAKE\A\B\")))
        Assert.True(Directory.Exists("/C/MAKE/A/B"))
    End Sub

    <Fact>
    Public Sub RightGivesLastCharacters()
        Dim F As New CONVTRM3
        ' A string shorter than the count comes back whole.
        Assert.Equal({"DE", "AB", "A"}, {F.RIGHT("ABCDE", 2), F.RIGHT("AB", 2), F.RIGHT("A", 2)})
    End Sub
End Class
