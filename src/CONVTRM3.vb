''' <summary>
''' Finds installations marked by a SIMA.INI file and moves this computer's terminal settings into a
''' numbered TERM\n\ folder inside the chosen one. After the user picks a language and presses
''' Enter, Cicle walks drives through the recursive Busca and fills SimaList with every matching
''' directory; choosing one runs GraDirect. GraDirect resolves this computer's key and old settings
''' folder through the Terminals section of that SIMA.INI, copies the files with DirMake and
''' DirCopy, then writes the new keys back. The shared Idioma, set at language choice, picks the
''' messages QT returns, and IniGet and IniSet wrap the kernel32 profile calls declared here.
''' </summary>
Public Class CONVTRM3
    ''' <summary>
    ''' Language code set in SelIdioma_KeyPress and read by QT; while it is still empty, QT returns
    ''' every key unchanged.
    ''' </summary>
    Private Shared Idioma As String
    ''' <summary>
    ''' Error number recorded by DirMake's handler for the MkDir call that is running.
    ''' </summary>
    Private Shared LastError As Integer




    Public Declare Function GetComputerName Lib "kernel32" Alias _
     "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) _
      As Integer
    ''' <summary>
    ''' Writes into the caller's space-filled sReturnedString, up to lSize characters, instead of
    ''' returning a string; IniGet supplies that buffer.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias _
      "GetPrivateProfileStringA" (ByVal sSectionName As String, ByVal _
      sKeyName As String, ByVal sDefault As String, ByVal _
      sReturnedString As String, ByVal lSize As Integer, ByVal sFileName As _
      String) As Integer
    Public Declare Function WritePrivateProfileString Lib "kernel32" _
      Alias "WritePrivateProfileStringA" (ByVal sSectionName As String, _
      ByVal sKeyName As String, ByVal sString As String, ByVal sFileName _
      As String) As Long

    Sub CONVTRM3_Load(ByVal sender As Object, _
                   ByVal e As System.EventArgs) Handles MyBase.Load
        ' Only the language list is shown at first; the progress label and the directory list
        ' appear later.
        SelIdioma.Visible = True
        Text1.Visible = False
        SimaList.Visible = False

        SelIdioma.Items.Add("CATALÀ")
        SelIdioma.Items.Add("GALEGO")
        SelIdioma.Items.Add("ARANÉS")
        SelIdioma.Items.Add("CASTELLANO")

        SelIdioma.SelectedIndex = 0
    End Sub
    Sub SimaList_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SimaList.KeyPress
        ' Enter runs the conversion and Escape ends the program.
        Select Case Asc(e.KeyChar)
            ' The character codes of Enter and Escape equal Keys.Enter and Keys.Escape, so Asc of
            ' the key can be compared with the enum values.
            Case Keys.Enter
                SimaList.Visible = False
                GraDirect()
                SimaList.Visible = True
            Case Keys.Escape
                End
        End Select
    End Sub
    Sub SimaList_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SimaList.MouseDoubleClick
        ' A double click takes the same path as pressing Enter.
        SimaList_KeyPress(sender, New KeyPressEventArgs(Chr(Keys.Enter)))
    End Sub

    Sub SelIdioma_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SelIdioma.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                SelIdioma.Visible = False
                ' Indexes 0 to 2 pick the CAT, GLG and OCI codes; index 3 and anything else fall
                ' to SPA.
                Select Case SelIdioma.SelectedIndex
                    Case 0
                        Idioma = "CAT"
                    Case 1
                        Idioma = "GLG"
                    Case 2
                        Idioma = "OCI"
                    Case Else
                        Idioma = "SPA"
                End Select
                ' Idioma must be set before this call, since QT reads it to translate the title.
                Me.Text = QT("SELECCIONE_DIRECTORIO_APLICACION")
                ' Cicle fills SimaList with the found directories before the list is shown and
                ' focused.
                Cicle()
                SimaList.Visible = True
                SimaList.Select()
            Case Keys.Escape
                End
        End Select
    End Sub
    Sub Cicle()
        Text1.Visible = True
        For Each dri As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives
            ' Fixed and network drives leave the Select and reach the search; every other drive
            ' type is skipped.
            Select Case dri.DriveType
                Case IO.DriveType.Fixed
                Case IO.DriveType.Network

                Case Else
                    Continue For
            End Select
            Busca(dri.Name, "SIMA.INI")
        Next
        Text1.Visible = False
    End Sub
    Sub Busca(ByVal Directori As String, ByVal Fitxer As String)
        Dim Tmp As String
        Tmp = Directori
        ' Paths over 60 characters keep their first 30 and last 32 characters around "...".
        ' CInt(True) is -1, so And -1 keeps a value and And 0 drops it. For a 100-character path
        ' the tail starts at 31 + 38 = 69, giving 30 + 3 + 32 = 65 characters; a 50-character path
        ' is shown whole.
        Tmp = Mid(Tmp, 1, 30) + Mid("...", 1, 3 And CInt(Len(Tmp) > 60)) + Mid(Tmp, 31 + ((Len(Tmp) - 31 - 31) And CInt(Len(Tmp) > 60)))
        Text1.Text = Tmp
        Text1.Refresh()
        Me.Refresh()

        ' res starts at 0, so if File.Exists throws, the directory counts as not matching.
        Dim res As Object = 0

        Try
            res = System.IO.File.Exists(Directori & Fitxer)
        Catch
        End Try

        ' A directory holding the file is listed and its subdirectories are not searched.
        ' Otherwise each subdirectory is searched with a trailing backslash, so the next call can
        ' append the file name; if listing them fails, that branch is skipped.
        If res Then
            SimaList.Items.Add(UCase(Directori))
        Else
            Try

                Dim di As New System.IO.DirectoryInfo(Directori)
                For Each D As System.IO.DirectoryInfo In di.GetDirectories("*.*")
                    Busca(D.FullName & "\", Fitxer)
                Next
            Catch
            End Try
        End If
    End Sub
    Sub GraDirect()
        Dim Nom As String
        Dim Comp As String
        Dim Term As Object
        Dim Cnt As Object
        Dim Clau As String
        Dim FiniNou As String
        Dim Nombre As Object
        Dim DirAntic As String

        ' Nothing happens unless a directory is selected.
        If SimaList.SelectedIndex < 0 Then Exit Sub
        Nom = SimaList.Items(SimaList.SelectedIndex)
        Comp = CompName()
        ' The computer name is looked up first; if it has no entry, the MAC address of the first
        ' interface that is up becomes the key.
        Clau = IniGet(Nom & "Sima.ini", "Terminals", Comp)

        If Clau = "" Then
            Clau = MacAddr("", 0)
        End If

        ' The key's value is the old settings folder; the TERM environment variable is the
        ' fallback, and with neither the conversion stops.
        DirAntic = IniGet(Nom & "Sima.ini", "Terminals", Clau)

        If DirAntic = "" Then
            DirAntic = Environ("TERM")
            If DirAntic = "" Then
                MsgBox(QT("ESTE TERMINAL NO TIENE CONFIGURACION ANTIGUA EN ") & Nom)
                Exit Sub
            End If

        End If

        ' A value starting with TERM\ was written by an earlier conversion.
        If Mid(DirAntic, 1, 5) = "TERM\" Then
            MsgBox(QT("ESTE TERMINAL YA TIENE CONFIGURACION NUEVA EN ") & Nom)
        Else

            ' Values without a drive colon or a leading backslash are relative to the application
            ' directory, so "OLD\" becomes Nom & "OLD\".
            If Mid(DirAntic, 2, 1) <> ":" AndAlso Mid(DirAntic, 1, 1) <> "\" Then
                DirAntic = Nom & DirAntic
            End If

            ' Val gives 0 for a missing MaxTerm, and the loop then does not run, leaving Term at
            ' 1.
            Nombre = Val(IniGet(Nom & "Sima.ini", "Terminals", "MaxTerm"))

            Term = 1
            ' Term equals Cnt at each comparison, so this finds the first TermN key holding this
            ' computer's name. With MaxTerm 3 and Term2 matching, Term ends as 2; with no match it
            ' ends as 4, one past the last slot.
            For Cnt = 1 To Nombre

                If IniGet(Nom & "Sima.ini", "Terminals", "Term" & LTrim(Str(Term))) = Comp Then
                    Term = Cnt
                    Exit For
                End If
                Term = Cnt + 1
            Next Cnt

            FiniNou = "TERM\" & LTrim(Str(Term)) & "\"

            ' Every folder along the path is created before the copy, because File.Copy needs the
            ' target folder to exist.
            DirMake(Nom & FiniNou)

            Text1.Visible = True
            ' When the old settings live in the application directory itself, only the listed
            ' terminal files are copied; a separate old folder is copied whole.
            If DirAntic = "" Or DirAntic = Nom Then
                DirCopy(DirAntic & "SIMATERM.INI", Nom & FiniNou)
                DirCopy(DirAntic & "JOBLSTPR.INI", Nom & FiniNou)
                DirCopy(DirAntic & "PRINTER.CFG", Nom & FiniNou)
                DirCopy(DirAntic & "SCRN.CFG", Nom & FiniNou)
                DirCopy(DirAntic & "FEMPRESA.CFG", Nom & FiniNou)
                DirCopy(DirAntic & "SYSTEM.CFG", Nom & FiniNou)
                DirCopy(DirAntic & "NCALRETE.CFG", Nom & FiniNou)
            Else
                DirCopy(DirAntic & "*.*", Nom & FiniNou)
            End If
            Text1.Visible = False

            ' MaxTerm grows only when a slot past the last one was taken.
            If Term > Nombre Then
                Nombre = Nombre + 1

                IniSet(Nom & "Sima.ini", "Terminals", "MaxTerm", LTrim(Str(Nombre)))
            End If
            ' These keys link computer name, then MAC or previous key, then "TERM\n\". On the next
            ' run the lookup of DirAntic returns the TERM\ path and conversion is refused.
            IniSet(Nom & "Sima.ini", "Terminals", "Term" & LTrim(Str(Term)), Comp)
            IniSet(Nom & "Sima.ini", "Terminals", Comp, Clau)
            IniSet(Nom & "Sima.ini", "Terminals", Clau, FiniNou)

            MsgBox(QT("COPIADA CONFIGURACION TERMINAL A ") & Nom)
        End If
    End Sub
    ''' <summary>
    ''' Looks the Spanish key up in the table for Idioma; keys missing from that table, and every
    ''' key under SPA, come back unchanged.
    ''' </summary>
    Public Function QT(ByVal Q As String) As String
        Dim RES As String
        RES = Q

        Select Case Idioma
            Case "CAT"

                Select Case Q
                    Case "CORRECTO ? "
                        RES = "CORRECTE ? "
                    Case "|S,SI|N,NO"
                        RES = "|S,SÍ|N,NO"
                    Case "SELECCIONE_DIRECTORIO_APLICACION"
                        RES = "SELECCIONEU_DIRECTORI_APLICACIÓ"
                    Case "COPIADA CONFIGURACION TERMINAL A "
                        RES = "COPIADA CONFIGURACIÓ TERMINAL A "
                    Case "ESTE TERMINAL NO TIENE CONFIGURACION ANTIGUA EN "
                        RES = "AQUEST TERMINA NO TÉ CONFIGURACIÓ ANTIGA A "
                    Case "ESTE TERMINAL YA TIENE CONFIGURACION NUEVA EN "
                        RES = "AQUEST TERMINAL JA TÉ CONFIGURACIÓ NOVA A "
                End Select
            Case "GLG"

                Select Case Q
                    Case "CORRECTO ? "
                        RES = "CORRECTO ? "
                    Case "|S,SI|N,NO"
                        RES = "|S,SI|N,NOM"
                    Case "SELECCIONE_DIRECTORIO_APLICACION"
                        RES = "SELECCIONE_DIRECTÓRIO_APLICAÇOM"
                    Case "COPIADA CONFIGURACION TERMINAL A "
                        RES = "COPIADA CONFIGURAÇOM TERMINAL A "
                    Case "ESTE TERMINAL NO TIENE CONFIGURACION ANTIGUA EN "
                        RES = "ESTE TERMINAL NOM TEM CONFIGURAÇOM ANTIGA EM "
                    Case "ESTE TERMINAL YA TIENE CONFIGURACION NUEVA EN "
                        RES = "ESTE TERMINAL JÁ TEM CONFIGURAÇOM NOVA EM "
                End Select
            Case "OCI"

                Select Case Q
                    Case "CORRECTO ? "
                        RES = "CORRÈCTE ? "
                    Case "|S,SI|N,NO"
                        RES = "|S,ÒC|N,NON"
                    Case "SELECCIONE_DIRECTORIO_APLICACION"
                        RES = "SELECCIONATZ_DIRECTÒRI_APLICACION"

                    Case "COPIADA CONFIGURACION TERMINAL A "
                        RES = "COPIADA CONFIGURACION TERMINAU A "

                    Case "ESTE TERMINAL NO TIENE CONFIGURACION ANTIGUA EN "
                        RES = "AGUEST TERMINAU NON A CONFIGURACION ANTICA A "
                    Case "ESTE TERMINAL YA TIENE CONFIGURACION NUEVA EN "
                        RES = "AGUEST TERMINAU JA A CONFIGURACION NAUA A "
                End Select
        End Select
        QT = RES
        RES = ""
    End Function
    Public Function CompName() As String
        Dim RES As String
        ' The buffer is cut at the first null, as IniGet cuts the values it compares the name with.
        RES = Space(16)
        GetComputerName(RES, Len(RES))
        CompName = Mid(RES, 1, InStr(RES & vbNullChar, vbNullChar) - 1)
        RES = ""
    End Function
    ''' <summary>
    ''' Returns the physical address of the first interface whose status is Up, in ToString form, or
    ''' twelve zeros if none is up.
    ''' </summary>
    Public Function MacAddr(ByVal Estacio As String, ByVal Lan As Integer) As String
        Dim RES As String
        Dim Coleccion As System.Net.NetworkInformation.NetworkInterface()
        Coleccion = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
        RES = "000000000000"
        For Each ni As System.Net.NetworkInformation.NetworkInterface In Coleccion
            MsgBox("nom " & ni.Id & ", ip " & ni.GetPhysicalAddress.ToString & ", oper " & ni.OperationalStatus.ToString)
            If ni.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                RES = ni.GetPhysicalAddress.ToString
                Exit For
            End If
        Next
        MacAddr = RES
        RES = ""
    End Function
    Public Function IniGet(ByVal Fitx As String, ByVal Seccio As String, ByVal Variable As String) As String
        Dim RES As String

        RES = Space(1024)
        GetPrivateProfileString(Seccio, Variable, "", RES, Len(RES), Fitx)
        ' The buffer is cut at the first null. The extra null makes sure InStr finds one even if
        ' the buffer is full.
        RES = Mid(RES, 1, InStr(RES & vbNullChar, vbNullChar) - 1)
        IniGet = RES
        RES = ""
    End Function
    Public Sub IniSet(ByVal Fitx As String, ByVal Seccio As String, ByVal Variable As String, ByVal Valor As String)
        ' Writes or replaces one key in the given section of the file.
        WritePrivateProfileString(Seccio, Variable, Valor, Fitx)

    End Sub
    ''' <summary>
    ''' Creates each folder of Pth from the first one below the drive root down to the last,
    ''' returning 0 or the error number that stopped it.
    ''' </summary>
    Public Function DirMake(ByVal Pth As String)
        Dim Tmp As String
        Dim Ptr As Object
        Dim Er As Object


        ' Starting past the drive colon skips the root backslash. For C:\APP\TERM\3\ the first
        ' match is the backslash at position 7, so C:\APP is made first, then C:\APP\TERM and
        ' C:\APP\TERM\3.
        Ptr = InStr(Pth, ":") + 1
        Er = 0

        Do
            ' Appending a backslash lets a path without a trailing one still yield its last
            ' folder.
            Ptr = InStr(Ptr + 1, Pth & "\", "\")
            If Ptr = 0 Then Exit Do
            Tmp = Mid(Pth, 1, Ptr - 1)
            LastError = 0

            ' Errors from MkDir jump to MkDirError, which records the number in LastError and
            ' resumes at the next line.
            On Error GoTo MkDirError
            MkDir(Tmp)
            On Error GoTo 0

            ' Errors 75 and 76 do not stop the walk, so folders that already exist are passed
            ' over; any other number ends it and becomes the result.
            If LastError <> 75 And LastError <> 76 And LastError <> 0 Then
                Er = LastError
                Exit Do
            End If

        Loop While (Ptr < Len(RTrim(Pth)))

        DirMake = Er
        Tmp = ""
        Exit Function
MkDirError:
        LastError = Err.Number
        Resume Next


    End Function
    ''' <summary>
    ''' Origen is a folder plus a file pattern. Trailing characters are dropped until a colon,
    ''' backslash or slash ends the string, so C:\APP\SCRN.CFG splits into folder C:\APP\ and
    ''' pattern SCRN.CFG, while C:\OLD\*.* copies every file of C:\OLD\. Copies overwrite files of
    ''' the same name in Desti's folder.
    ''' </summary>
    Public Sub DirCopy(ByVal Origen As String, ByVal Desti As String)
        Dim Ori As String
        Dim Des As String
        Dim Tmp As String
        Dim Txt As String
        Ori = Origen
        Do While InStr(":\/", Strings.Right(Ori, 1)) = 0
            Ori = Mid(Ori, 1, Len(Ori) - 1)
        Loop
        Des = Desti

        Do While InStr(":\/", Strings.Right(Des, 1)) = 0
            Des = Mid(Des, 1, Len(Des) - 1)
        Loop

        Dim di As New System.IO.DirectoryInfo(Ori)

        For Each fi As System.IO.FileInfo In di.GetFiles(Mid(Origen, Len(Ori) + 1))
            Tmp = fi.Name
            Txt = Ori & Tmp
            ' Same shortening as in Busca, for the progress label.
            Txt = Mid(Txt, 1, 30) + Mid("...", 1, 3 And CInt(Len(Txt) > 60)) + Mid(Txt, 31 + ((Len(Txt) - 31 - 31) And CInt(Len(Txt) > 60)))

            Text1.Text = Txt

            System.IO.File.Copy(Ori & Tmp, Des & Tmp, True)

        Next

        Ori = ""
        Des = ""
        Tmp = ""
    End Sub
    ''' <summary>
    ''' Returns the last Lon characters, or the whole string when it is shorter: RIGHT("ABCDEF", 2)
    ''' starts at 1 + 4 = 5 and gives "EF".
    ''' </summary>
    Public Function RIGHT(ByVal Valor As String, ByVal Lon As Integer) As String
        RIGHT = Mid(Valor, 1 + ((Len(Valor) - Lon) And CInt(Len(Valor) >= Lon)))
    End Function

End Class
