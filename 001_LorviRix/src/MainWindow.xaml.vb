' Builds a plain-text diagnostic report of the local machine, shows it in the window and then
' offers to save it as Report.txt beside the executable. The constructor registers an assembly
' resolver, shows the window and runs GetInfos, which collects the machine name, network adapters,
' OS and runtime details, a file date and version table from GetAssemblyInfo, and the folder and
' object listing from CheckStructure. Every section is appended through AddToReport to the shared
' strReport field, which is copied to txtInfo only at the end. WriteToFile saves the text box
' contents. Most fixed text and search paths are fetched from EmbeddedStringReader by numeric
' offset.
Imports System.Windows
Imports System.Net.NetworkInformation
Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports EmbeddedResources

Class MainWindow
    ''' <summary>
    ''' Holds the whole report as it grows. It starts as Nothing, which the &amp; operator in
    ''' AddToReport treats as an empty string.
    ''' </summary>
    Dim strReport As String
    Dim path As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName().CodeBase).Replace("file:\", "")
    Public Sub New()
        ' Registered before anything else so that CheckStructure can load its interop assemblies
        ' through AssemblyResolve when they are not found in the usual places.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
        InitializeComponent()
        LabelVersion.Content += My.Application.Info.Version.ToString
        ' The window is shown, and pending messages are pumped, before GetInfos runs. GetInfos
        ' does all its work on the UI thread, so without this the window would stay unpainted
        ' until the report was finished.
        Me.Show()
        System.Windows.Forms.Application.DoEvents()
        GetInfos()
    End Sub

    ''' <summary>
    ''' Fills strReport section by section in a fixed order, puts the finished text in txtInfo and
    ''' then calls WriteToFile. The order of the AddToReport calls is the order of the report.
    ''' </summary>
    Private Sub GetInfos()
        Dim objNa As NetworkInterface = Nothing
        Dim macAddress As String = ""


        AddToReport(EmbeddedStringReader.ReadString(140))
        AddToReport(EmbeddedStringReader.ReadString(177))
        AddToReport(EmbeddedStringReader.ReadString(214))
        AddToReport(EmbeddedStringReader.ReadString(251))
        AddToReport(EmbeddedStringReader.ReadString(288))
        AddToReport(EmbeddedStringReader.ReadString(325))
        AddToReport(EmbeddedStringReader.ReadString(362))
        AddToReport(EmbeddedStringReader.ReadString(399))
        AddToReport(EmbeddedStringReader.ReadString(436))
        AddToReport(EmbeddedStringReader.ReadString(473))
        AddToReport(EmbeddedStringReader.ReadString(510))
        AddToReport("Computer Name :  " & Environment.MachineName)
        AddToReport("")

        ' Adapters whose physical address prints as an empty string are skipped, so each listed
        ' adapter shows its hex address followed by its name and description and a blank line.
        For Each objNa In NetworkInterface.GetAllNetworkInterfaces()
            macAddress = objNa.GetPhysicalAddress().ToString
            If macAddress <> "" Then
                AddToReport("Mac : " & macAddress)
                AddToReport("     Name = " & objNa.Name)
                AddToReport("     Desc = " & objNa.Description)
                AddToReport("")
            End If
        Next

        objNa = Nothing

        'OS Info
        Dim osName As String
        Dim osMajorVersion As String
        Dim osMinorVersion As String

        ' osName gets the "Unknown" fallback only for the Contains checks below; the printed lines
        ' read My.Computer.Info directly.
        osName = My.Computer.Info.OSFullName
        If osName Is Nothing Then
            osName = "Unknown"
        End If
        ' Both versions are kept as strings.
        osMajorVersion = System.Environment.OSVersion.Version.Major
        osMinorVersion = System.Environment.OSVersion.Version.Minor

        AddToReport("")
        AddToReport(My.Computer.Info.OSFullName)
        AddToReport(My.Computer.Info.OSVersion)
        AddToReport(Environment.OSVersion.ServicePack)

        AddToReport(".Net : " & Environment.Version.ToString())

        ' The branches are tested in order and only the first match adds a line. The first two add
        ' the same text and differ only in the substring looked for in osName.
        If osMajorVersion = "6" And osMinorVersion = EmbeddedStringReader.ReadString(696) And osName.Contains(EmbeddedStringReader.ReadString(699)) Then
            AddToReport(EmbeddedStringReader.ReadString(754))
        ElseIf osMajorVersion = "6" And osMinorVersion = EmbeddedStringReader.ReadString(696) And osName.Contains(EmbeddedStringReader.ReadString(767)) Then
            AddToReport(EmbeddedStringReader.ReadString(754))
        ElseIf osMajorVersion = "6" And osMinorVersion = EmbeddedStringReader.ReadString(788) Then
            AddToReport(EmbeddedStringReader.ReadString(791))
        ElseIf osMajorVersion >= 6 Then
            'VISTA ...
            Using MySearch As New Management.ManagementObjectSearcher(EmbeddedStringReader.ReadString(804), "Select * FROM Win32_OperatingSystem"), MyResults As Management.ManagementObjectCollection = MySearch.Get()
                For Each MyData As Management.ManagementObject In MyResults

                    AddToReport(MyData("Caption"))

                Next
            End Using
        Else
            AddToReport(".Net Framework support - Unknown")
        End If

        AddToReport("")
        AddToReport("")

        ' Each column is padded to 20 characters. A longer value is not cut, so it pushes the
        ' following columns to the right.
        AddToReport("File".PadRight(20) & "Modif. Date".PadRight(20) & "Version".PadRight(20))
        AddToReport("---".PadRight(20) & EmbeddedStringReader.ReadString(1106).PadRight(20) & EmbeddedStringReader.ReadString(1106).PadRight(20))
        ' One table row for each file name, in this order. Each row is written by GetAssemblyInfo.
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1161))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1192))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1251))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1350))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1425))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1504))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1569))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1616))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1707))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1750))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1787))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1828))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1879))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1916))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1937))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(1968))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(2007))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(2036))
        GetAssemblyInfo(EmbeddedStringReader.ReadString(2075))

        ' Must run before txtInfo.Text is set below, because CheckStructure writes temporary
        ' progress lines into the text box and they are overwritten here.
        CheckStructure()

        txtInfo.Text = strReport
        ' The save prompt comes only after the report text is in txtInfo, because WriteToFile
        ' saves the text box and not strReport.
        WriteToFile()
    End Sub

    ''' <summary>
    ''' Asks the user before saving. The prompt depends on whether Report.txt already exists. Any
    ''' answer other than Yes leaves saveReport False, and nothing is written.
    ''' </summary>
    Private Sub WriteToFile()
        Dim saveReport As Boolean
        If System.IO.File.Exists(path & "\Report.txt") Then
            If System.Windows.MessageBox.Show(path & "\Report.txt " & Environment.NewLine & "Overwrite ?", "Windows Info", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                saveReport = True
            End If
        Else
            If System.Windows.MessageBox.Show("Save as " & Environment.NewLine & path & "\Report.txt ?", "Windows Info", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                saveReport = True
            End If
        End If

        If (saveReport) Then
            Try
                ' The False argument truncates an existing file instead of appending to it.
                ' WriteLine adds one extra line break after the text.
                Using objStream As New System.IO.StreamWriter(path & "\Report.txt", False)
                    objStream.WriteLine(txtInfo.Text)
                End Using
            Catch ex As Exception
                ' A failed write is reported in a message box and not raised any further, so the
                ' window stays open.
                System.Windows.MessageBox.Show(ex.Message, "Windows Info")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Appends one line plus Environment.NewLine. An empty argument adds a blank line.
    ''' </summary>
    Private Sub AddToReport(ByVal strInfo As String)
        strReport = strReport & strInfo & Environment.NewLine
    End Sub

    ''' <summary>
    ''' Finds the named file in a fixed list of candidate folders, where the first existing path
    ''' wins, and appends one row with its name, last write time and file version. If no candidate
    ''' exists, assemblyPath becomes an empty string and both columns read "Not Found".
    ''' </summary>
    Private Sub GetAssemblyInfo(ByVal assemblyFileName As String)
        Dim assemblyPath As String = EmbeddedStringReader.ReadString(2330) & assemblyFileName
        Dim assemblyName As String = assemblyFileName.PadRight(20)

        If Not System.IO.File.Exists(assemblyPath) Then
            assemblyPath = EmbeddedStringReader.ReadString(2484) & assemblyFileName
            If Not System.IO.File.Exists(assemblyPath) Then
                assemblyPath = EmbeddedStringReader.ReadString(2569) & assemblyFileName
                If Not System.IO.File.Exists(assemblyPath) Then
                    assemblyPath = EmbeddedStringReader.ReadString(2652) & assemblyFileName
                    If Not System.IO.File.Exists(assemblyPath) Then
                        assemblyPath = EmbeddedStringReader.ReadString(2788) & assemblyFileName
                        If Not System.IO.File.Exists(assemblyPath) Then
                            assemblyPath = EmbeddedStringReader.ReadString(2928) & assemblyFileName
                            If Not System.IO.File.Exists(assemblyPath) Then
                                assemblyPath = EmbeddedStringReader.ReadString(2788) & assemblyFileName
                                If Not System.IO.File.Exists(assemblyPath) Then
                                    assemblyPath = EmbeddedStringReader.ReadString(3076) & assemblyFileName
                                    If Not System.IO.File.Exists(assemblyPath) Then
                                        assemblyPath = EmbeddedStringReader.ReadString(3203) & assemblyFileName
                                        If Not System.IO.File.Exists(assemblyPath) Then
                                            assemblyPath = EmbeddedStringReader.ReadString(3401) & assemblyFileName
                                            If Not System.IO.File.Exists(assemblyPath) Then
                                                assemblyPath = EmbeddedStringReader.ReadString(3587) & assemblyFileName
                                                If Not System.IO.File.Exists(assemblyPath) Then
                                                    assemblyPath = EmbeddedStringReader.ReadString(3727) & assemblyFileName
                                                    If Not System.IO.File.Exists(assemblyPath) Then
                                                        assemblyPath = EmbeddedStringReader.ReadString(3854) & assemblyFileName
                                                        If Not System.IO.File.Exists(assemblyPath) Then
                                                            assemblyPath = EmbeddedStringReader.ReadString(3994) & assemblyFileName
                                                            If Not System.IO.File.Exists(assemblyPath) Then
                                                                assemblyPath = EmbeddedStringReader.ReadString(4121) & assemblyFileName
                                                                If Not System.IO.File.Exists(assemblyPath) Then
                                                                    assemblyPath = EmbeddedStringReader.ReadString(4214) & assemblyFileName
                                                                    If Not System.IO.File.Exists(assemblyPath) Then
                                                                        ' After the embedded folders, the executable's own
                                                                        ' folder is tried.
                                                                        assemblyPath = path & "\" & assemblyFileName
                                                                        If Not System.IO.File.Exists(assemblyPath) Then
                                                                            ' Then the parts subfolder under the folder named by
                                                                            ' this environment variable is tried. As a last
                                                                            ' step, the same path is tried with "Reports_4.3"
                                                                            ' replaced by "Reports".
                                                                            assemblyPath = Environment.GetEnvironmentVariable("PBS_MULTIPLAN") & "\parts\" & assemblyFileName
                                                                            If Not System.IO.File.Exists(assemblyPath) Then
                                                                                assemblyPath = Replace(Environment.GetEnvironmentVariable("PBS_MULTIPLAN"), "Reports_4.3", "Reports") & "\parts\" & assemblyFileName
                                                                                If Not System.IO.File.Exists(assemblyPath) Then
                                                                                    assemblyPath = ""
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Dim fileVersion As String
        Dim dateModified As String

        Try
            If assemblyPath = "" Then
                dateModified = "Not Found"
            Else
                ' In a custom format string, "/" and ":" are the culture's date and time
                ' separators, so on some cultures the separators printed are not "/" and ":".
                dateModified = System.IO.File.GetLastWriteTime(assemblyPath).ToString("yyyy/MM/dd HH:mm")
            End If
        Catch ex As Exception
            dateModified = "Not Found"
        End Try
        Try
            ' An empty assemblyPath makes GetVersionInfo throw, so the version column shows "Not
            ' Found" as well.
            fileVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(assemblyPath).FileVersion
        Catch ex As Exception
            fileVersion = "Not Found"
        End Try
        ' A file with no version information gives Nothing here, and it is printed as an empty
        ' column rather than "Not Found".
        If fileVersion Is Nothing Then
            fileVersion = ""
        End If

        ' The name is padded once, at the start, to 20 characters, so all three columns line up
        ' with the header written in GetInfos.
        AddToReport(assemblyName & dateModified.PadRight(20) & fileVersion.PadRight(20))
    End Sub

    ''' <summary>
    ''' Saves the current text box contents again, with the same overwrite prompt.
    ''' </summary>
    Private Sub ButtonSave_Click(sender As Object, e As RoutedEventArgs) Handles ButtonSave.Click
        WriteToFile()
    End Sub

    ''' <summary>
    ''' Called by the runtime whenever an assembly cannot be resolved. Returning Nothing lets normal
    ''' failure continue. Any exception here is swallowed and also ends in Nothing.
    ''' </summary>
    Private Function AssemblyResolve(sender As Object, args As System.ResolveEventArgs) As Reflection.Assembly
        Try

            Dim requestingAssemblyName As String = args.Name.Split(","c)(0)

            ' Assemblies whose simple name starts with "Microsoft" are never searched for here.
            If requestingAssemblyName.StartsWith("Microsoft") Then

                Return Nothing
            End If

            Dim dllBasePath As String = Environment.GetEnvironmentVariable("PBS_MULTIPLAN") & EmbeddedStringReader.ReadString(4564)
            Dim libraryPath As String = dllBasePath
            ' The substituted folder is tried first and the unmodified one second. If the
            ' environment variable does not contain "Reports_4.3", both entries are the same
            ' folder.
            libraryPath = libraryPath.Replace("Reports_4.3", EmbeddedStringReader.ReadString(4573))

            Dim fileNames As String() = New String() {
                libraryPath,
                dllBasePath
            }

            ' The first folder that contains the .dll wins, and that file is loaded with LoadFrom.
            For Each basePath As String In fileNames
                Dim parentAssemblyFile As String = basePath & "\" & requestingAssemblyName & ".dll"
                If System.IO.File.Exists(parentAssemblyFile) Then
                    Return System.Reflection.Assembly.LoadFrom(parentAssemblyFile)
                End If
            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Connects to the COM automation system, lists the folders under a template folder together
    ''' with their aspect counts, then lists each application object with a version and date taken
    ''' from folder probes. On success it hides ButtonSave.
    ''' </summary>
    Private Sub CheckStructure()
        Dim objABBApp As ABBSystem = Nothing
        Dim objABBObjects As ABBObjects = Nothing
        Dim objABBCursor As ABBStructureCursor

        Try
            ' Creates the COM object by CLSID and takes its default system. If any step up to
            ' reading the structure cursor fails, the sub exits early, the report gets no
            ' structure section and ButtonSave stays visible.
            objABBApp = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("247109FC-FC95-11D2-A09F-00A0C9D041DF"))), ABBSystems).DefaultSystem()

            objABBObjects = CType(CType(objABBApp, IABBSystem).Item("ABBApplication"), ABBObjects)

            objABBCursor = objABBApp.StructureCursor

        Catch excError As Exception
            System.Windows.Forms.MessageBox.Show("Agences is not started, Exit.")

            Exit Sub
        End Try

        AddToReport("")
        AddToReport(EmbeddedStringReader.ReadString(4746))
        AddToReport(EmbeddedStringReader.ReadString(4769))

        ' Places the cursor on the template folder. CursorNext then moves past it, so the starting
        ' folder itself is not listed.
        CType(objABBCursor, IABBStructureCursor).SetCursor("AdminDBFOLDER", "ReportTemplatesDBFOLDER")
        objABBCursor.MarkSubtree()
        objABBCursor.CursorNext()
        ' Walks objects in cursor order until it reaches one named "[Var]". Ending the loop
        ' depends on such an object being reached. Only objects of type Folder are reported.
        While objABBCursor.Object.Name <> "[Var]"
            If objABBCursor.Object.ObjectType.name = "Folder" Then

                Dim folderAspects As ABBAspects = CType(objABBApp.AspectCategories().Item(objABBCursor.Object.id).Aspects, ABBAspects)
                Dim i As Long
                Dim j As Long

                ' i is the aspect count with inherited aspects included, and j is the count
                ' without them minus i. For example, 12 and then 9 gives i = 12 and j = -3, and
                ' both are printed right-aligned in 3 characters.
                folderAspects.IncludeInheritedAspects(True)
                i = folderAspects.Count
                folderAspects.IncludeInheritedAspects(False)
                j = folderAspects.Count - i

                ' Folders whose name contains "<HQ>" get a flagged line. All other folders get the
                ' standard suffix.
                If objABBCursor.Object.Name.Contains("<HQ>") Then
                    AddToReport(objABBCursor.Object.id & " _ " & objABBCursor.Object.Name.PadRight(10) & " _ Number of apectCategory host : " & i.ToString.PadLeft(3) & j.ToString.PadLeft(3) & " _ Anormal Sub Folder (HQ) detected")
                Else
                    AddToReport(objABBCursor.Object.id & " _ " & objABBCursor.Object.Name.PadRight(10) & " _ Number of apectCategory host : " & i.ToString.PadLeft(3) & j.ToString.PadLeft(3) & EmbeddedStringReader.ReadString(5240))
                End If
            End If
            objABBCursor.CursorNext()
        End While

        AddToReport("")
        AddToReport(EmbeddedStringReader.ReadString(5290))
        AddToReport(EmbeddedStringReader.ReadString(5299))

        Dim objectIndex As Integer
        Dim strDate As String
        Dim strVer As String

        ' objectIndex starts at the Integer default of 0. Every item except the one named
        ' "ABBApplication" gets one report line.
        While objectIndex < objABBObjects.Count

            If objABBObjects.Item(objectIndex).Name <> "ABBApplication" Then
                'ADD INFO STRUCT
                strDate = "Not found"
                strVer = "Not found"


                ' The version and date probes run only if the object's folder has an __H
                ' subfolder. Otherwise both values stay "Not found".
                If System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & "\__H") Then
                    If System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5446)) Then
                        strVer = EmbeddedStringReader.ReadString(788)
                    ElseIf System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5519)) Then
                        strVer = EmbeddedStringReader.ReadString(696)
                    ElseIf System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5594)) Then
                        strVer = EmbeddedStringReader.ReadString(5659)
                    ElseIf System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5662)) Then
                        strVer = EmbeddedStringReader.ReadString(5725)


                    End If
                    ' For the date, as for the version above, the first existing probe folder
                    ' decides the value. If none of them exists, the value stays "Not found".
                    If System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5728)) Then
                        strDate = EmbeddedStringReader.ReadString(788)
                    ElseIf System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5793)) Then
                        strDate = EmbeddedStringReader.ReadString(696)
                    ElseIf System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5860)) Then
                        strDate = EmbeddedStringReader.ReadString(5659)
                    ElseIf System.IO.Directory.Exists(EmbeddedStringReader.ReadString(5434) & objABBObjects.Item(objectIndex).Name & EmbeddedStringReader.ReadString(5927)) Then
                        strDate = EmbeddedStringReader.ReadString(5725)


                    End If
                End If


                ' The progress lines written straight into txtInfo are temporary. Once
                ' CheckStructure returns, GetInfos replaces the whole text with strReport.
                txtInfo.Text = txtInfo.Text & Environment.NewLine & objABBObjects.Item(objectIndex).Name & " -- OK"

                ' Repaints the window so that each progress line shows while the loop is still
                ' running on the UI thread.
                System.Windows.Forms.Application.DoEvents()

                ' strVer is reused to build the finished report line: the object name padded to 10
                ' characters, the version, a separator and then the date.
                strVer = objABBObjects.Item(objectIndex).Name.PadRight(10) & strVer & EmbeddedStringReader.ReadString(6011) & strDate
                AddToReport(strVer)
            End If
            objectIndex = objectIndex + 1
        End While

        AddToReport("")
        AddToReport(EmbeddedStringReader.ReadString(6014))
        AddToReport(EmbeddedStringReader.ReadString(5299))
        AddToReport(EmbeddedStringReader.ReadString(6035))
        AddToReport(EmbeddedStringReader.ReadString(6052))
        AddToReport(EmbeddedStringReader.ReadString(6196))
        AddToReport(EmbeddedStringReader.ReadString(6281))

        objABBCursor = Nothing
        objABBApp = Nothing
        objABBObjects = Nothing

        ' Runs only when the structure section completed. GetInfos still calls WriteToFile
        ' afterwards, so the user is asked once to save.
        ButtonSave.Visibility = Visibility.Hidden
    End Sub

End Class
