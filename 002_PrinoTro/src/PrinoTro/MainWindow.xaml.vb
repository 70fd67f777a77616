' Runs a timed scan over the aspect categories of the default 800xA system and hands each aspect
' in turn to a SnapshotWindow to capture. The constructor reads command-line settings and creates
' the folder tree under a base folder. It then decrypts a license file with a passphrase built
' from each adapter's physical address and parses the decrypted text into snapshotList, which maps
' category names to a one-character marker. CheckSnapshotList builds a counter for each category,
' Service archives earlier output and toggles serviceReady, and UpdateGraphics re-arms a
' DispatcherTimer each tick, advancing a counter only when snapShot.isDone is True. When no
' category is left, the service stops or the window closes, depending on serviceMode.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports ABB.xA.Core
Imports System.Net.NetworkInformation
Imports System.Windows.Threading
Imports System.Diagnostics
Imports System.Reflection
Imports ABB.xA.Core.AspectObjects
Imports App.Security


Namespace PrinoTro
Class MainWindow

    ''' <summary>
    ''' Default system from the ABBSystems COM object; its AspectCategories collection is looked up
    ''' by the names held in snapshotList.
    ''' </summary>
    Dim abbSystem As ABBSystem
    Dim systems As ABBSystems
    Dim abbObject As ABBObject
    Dim abbAspect As ABBAspect
    Dim abbAspects As ABBAspects

    ''' <summary>
    ''' Category name to marker character; an ARCHIVE_UP or UP marker makes the category include
    ''' inherited aspects, and the marker is passed to GetGraphic with each aspect.
    ''' </summary>
    Dim snapshotList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Index of the last aspect handed out for each category; only categories that had at least one
    ''' aspect when CheckSnapshotList ran get an entry.
    ''' </summary>
    Dim snapCounterAspects As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Aspect count of the category in abbAspects; getSystemAspectCount sets it back to
    ''' MaxAspectCount when it picks nothing.
    ''' </summary>
    Dim aspectCount As Integer = Config.MaxAspectCount

    ''' <summary>
    ''' An empty string means no category is selected; UpdateGraphics treats that as the end of the
    ''' scan.
    ''' </summary>
    Dim currentActiveCategory As String

    Dim scanTimer As DispatcherTimer

    ''' <summary>
    ''' Toggled by Service; it gates both the work in UpdateGraphics and the re-arming of scanTimer.
    ''' </summary>
    Dim serviceReady As Boolean


    Private snapShot As SnapshotWindow

    Private objmgr As IDisposableObjectManager

    Private _configuration As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Keystroke buffer that Window_KeyUp compares against debugCode.
    ''' </summary>
    Private _typedKeys As String = ""

    ''' <summary>
    ''' True once Service has archived old files for a run; while it is True, CheckSnapshotList
    ''' keeps the existing counters and Service skips archiving.
    ''' </summary>
    Private archiveReady As Boolean

    Dim dataFolder As String
    Dim hSnapshotFolder As String
    Dim keyFolder As String
    Dim licenseFolder As String
    Dim decryptFolder As String
    Dim baseFolder As String
    Dim serviceMode As String
    Dim decryptionKey As String = "<decryption-key>"
    Dim debugCode As String = "<debug-code>"
    Dim licensePassphrase As String = "<license-passphrase>"
    Dim keyFileName As String = Config.KeyFileName
    Dim licenseFileName As String = Config.LicenseFileName
    ''' <summary>
    ''' CodeBase is a URI, so GetDirectoryName leaves a "file:\" prefix; removing it gives a local
    ''' folder that GetLicenseKey combines with appPartLocation.
    ''' </summary>
    Dim currentDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).Replace("file:\", "")
    ''' <summary>
    ''' Filled from the command line, then clamped to the Config minimum and maximum before it
    ''' reaches SnapshotWindow.
    ''' </summary>
    Dim snapshotPrecision As Integer



    Public Sub New()
        MyBase.New()

        Dim ipaddresses As ArrayList
        Dim activatesystem As Boolean = False
        ' Registered before any 800xA type is created, so assemblies the runtime cannot find are
        ' looked up in the plant folder by AssemblyResolve.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve

        Dim i As Integer
        Dim licenseKey As String = ""

        Try
            ' The COM object is created from its CLSID; if that fails, the window closes before
            ' InitializeComponent and nothing else is set up.
            systems = Activator.CreateInstance(Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("7AB782D6-3F9A-465A-8521-9F2CDC4B4885")))
            abbSystem = systems.DefaultSystem
        Catch ex As Exception
            MessageBox.Show("No aspect Directory available")
            Close()
            Return
        End Try

        _configuration = getConfiguration()

        ' A setting missing from the command line falls back to its Config default.
        If _configuration.TryGetValue(Config.BaseFolderKey, baseFolder) = False Then baseFolder = Config.ServiceLocation
        If _configuration.TryGetValue(Config.ServiceModeKey, serviceMode) = False Then serviceMode = Config.DefaultServiceMode

        ' The dictionary holds strings, so the value comes back through an Integer argument and is
        ' converted on return.
        If _configuration.TryGetValue(Config.PrecisionKey, snapshotPrecision) = False Then snapshotPrecision = Config.DefaultPrecision

        ' A value outside the range is pulled to the nearer bound.
        If snapshotPrecision < Config.MinimumPrecision Then snapshotPrecision = Config.MinimumPrecision
        If snapshotPrecision > Config.MaximumPrecision Then snapshotPrecision = Config.MaximumPrecision

        ' Only the base folder must already exist; the subfolders below are created as needed.
        If Not Directory.Exists(baseFolder) Then
            MessageBox.Show(Config.ServiceLocation & baseFolder & Config.BaseFolderMissing)
            Close()
            Return
        End If

        ' The paths are joined by plain concatenation, so any separators come from baseFolder or
        ' the Config suffixes.
        licenseFolder = baseFolder & Config.LicenseFolder
        keyFolder = baseFolder & Config.KeyFolder
        dataFolder = baseFolder & Config.DataFolder
        hSnapshotFolder = baseFolder & Config.HSnapshotFolder
        decryptFolder = baseFolder & Config.DecryptFolder

        InitializeComponent()

        LblMac.Text = ""

        '' This object manager will be used during a Test query operation. Do not remove

        objmgr = ObjectManagerFactory.CreateObjectManager(System800xA.GetCurrent())

        ' If any folder creation, the adapter query or the license read throws, the message is
        ' shown and construction goes on with LblMac possibly still empty.
        Try
            If Not Directory.Exists(dataFolder) Then
                Directory.CreateDirectory(dataFolder)
            End If
            If Not Directory.Exists(hSnapshotFolder) Then
                Directory.CreateDirectory(hSnapshotFolder)
            End If
            If Not Directory.Exists(licenseFolder) Then
                Directory.CreateDirectory(licenseFolder)
            End If
            If Not Directory.Exists(dataFolder & Config.ArchiveFolder) Then
                Directory.CreateDirectory(dataFolder & Config.ArchiveFolder)
            End If
            If Not Directory.Exists(hSnapshotFolder & Config.ArchiveFolder) Then
                Directory.CreateDirectory(hSnapshotFolder & Config.ArchiveFolder)
            End If

            ipaddresses = getMacAddress() 'retrieve mac address

            i = 0
            ' GetLicenseKey returns an empty string when none of its candidate files exists.
            licenseKey = GetLicenseKey()

            ' Each adapter address, prefixed to licensePassphrase, is tried as the key until one
            ' gives a nonempty result. For example, with three adapters where the second succeeds,
            ' the loop ends with i = 2. The decrypted text lands in LblMac and is parsed into
            ' categories below.
            While i < ipaddresses.Count And activatesystem = False
                Dim passphrase As New StringCipher(ipaddresses.Item(i) & licensePassphrase)
                Try
                    LblMac.Text = passphrase.Decrypt(licenseKey)
                    If LblMac.Text <> "" Then
                        activatesystem = True
                    End If
                Catch ex As System.Security.Cryptography.CryptographicException
                    'Continue, try decrypting with next adapters
                End Try
                passphrase = Nothing
                i = i + 1
            End While

            LabelLogFilePath.Content += My.Application.Log.DefaultFileLogWriter.FullLogFileName
            Dim logToolTip As ToolTip = New ToolTip
            logToolTip.Content = LabelLogFilePath.Content
            ToolTipService.SetToolTip(LabelLogFilePath, logToolTip)
        Catch ex As Exception
            Dim result1 As MessageBoxResult = MessageBox.Show(ex.Message)
        End Try

        ' Only a nonempty decryption enables the Start button.
        If LblMac.Text <> "" = False Then
            LblMac.Text = "No Mac Address detected." & Environment.NewLine & "Service will not start."
        Else

            BtnStart.IsEnabled = True
        End If

        LabelVersion.Content += My.Application.Info.Version.ToString

        ' isDone True marks the snapshot window as free, so the first tick in UpdateGraphics can
        ' hand it an aspect.
        snapShot = New SnapshotWindow(decryptionKey, dataFolder, hSnapshotFolder, snapshotPrecision, Label6.Content)
        snapShot.isDone = True

        ' Lines of the decrypted license text are parsed into snapshotList below.
        Dim Lines As String() = LblMac.Text.ToString().Split(CChar(Environment.NewLine))

        Dim category As String
        category = ""

        snapshotList.Clear()
        i = 0
        ' A "Plant" line opens a section, "Baseline" or "RolloutStage" closes it, and "Device"
        ' switches to a section that is not collected. Only lines inside a Plant section that end
        ' in one of the marker characters are added.
        For Each line As String In Lines
            'check if current string split is an aspect category
            If line.Trim().StartsWith("Plant") Then
                category = "Plant"
            End If

            If line.Trim().StartsWith("Baseline") Or line.Trim().StartsWith("RolloutStage") Then
                category = ""
            End If

            If line.Trim().StartsWith("Device") Then
                category = "Device"
            End If

            If category = "Plant" Then
                If line.Trim().EndsWith(Config.ARCHIVE_UP) Or line.Trim().EndsWith("=") Or line.Trim().EndsWith("~") Or line.Trim().EndsWith(Config.UP) Or line.Trim().EndsWith("\") Or line.Trim().EndsWith("?") Then

                    If line.TrimStart().StartsWith("NORNENIA.") Then

                        ' Fixed-width layout: after the four-character "NORNENIA." prefix, the next 29
                        ' characters hold the category name, and the last character of the line is
                        ' its marker. A repeated name makes Add throw, and nothing in this loop
                        ' catches it.
                        snapshotList.Add(line.TrimStart().Substring(4, 29).Trim, line.Substring(line.Length - 1).Trim) ' add aspectcategoryname and path to be created
                    Else

                        ' The name is the first 29 characters, so such a line needs at least that
                        ' length; the value is the last character of the untrimmed line.
                        snapshotList.Add(line.Substring(0, 29).Trim, line.Substring(line.Length - 1).Trim) ' add aspectcategoryname and path to be created

                    End If
                End If

            End If
        Next


        ' In AudReport mode the scan starts without a click. Without a license, the window closes
        ' because ProgrammaticallyStopService always closes in that mode.
        If serviceMode = Config.AudReport Then

            If BtnStart.IsEnabled = True Then
                CheckSnapshotList()
                Service()

            Else
                ProgrammaticallyStopService(False)
                Return
            End If
        End If

        ' The snapshot window is shown in every mode that gets this far.
        snapShot.Activate()
        snapShot.Show()


    End Sub


    ''' <summary>
    ''' Collects the physical address string of each network interface in enumeration order;
    ''' interfaces with no address give an empty string and are skipped.
    ''' </summary>
    Function getMacAddress()
        Dim ipAddress As String = ""
        Dim ipaddresses As New ArrayList

        Dim n As NetworkInterface
        For Each n In NetworkInterface.GetAllNetworkInterfaces 'For System
            ipAddress = n.GetPhysicalAddress.ToString           'Added this so it can pick anyMacAddress
            If (ipAddress <> "") Then
                ipaddresses.Add(ipAddress)
            End If
        Next
        Return ipaddresses
    End Function

    ''' <summary>
    ''' Picks the first category, in dictionary order, whose counter is below AspectDisplayAtOnce,
    ''' loads its aspects with or without inheritance according to its marker, and records their
    ''' count. If none qualifies, currentActiveCategory stays empty and aspectCount stays at
    ''' MaxAspectCount.
    ''' </summary>
    Private Sub getSystemAspectCount()
        aspectCount = Config.MaxAspectCount
        currentActiveCategory = ""


        For Each category As String In snapCounterAspects.Keys
            If snapCounterAspects.Item(category) < Config.AspectDisplayAtOnce Then
                currentActiveCategory = category 'only set category, do not change as changing will reset all values
                abbAspects = abbSystem.AspectCategories.Item(currentActiveCategory).Aspects 'get list of aspects from current category
                If snapshotList.Item(currentActiveCategory) = Config.ARCHIVE_UP Or snapshotList.Item(currentActiveCategory) = Config.UP Then
                    abbAspects.IncludeInheritedAspects(True)
                Else
                    abbAspects.IncludeInheritedAspects(False)
                End If

                aspectCount = abbAspects.Count
                Exit For 'exit for loop
            End If
        Next

    End Sub

    ''' <summary>
    ''' Runs on every timer tick and once directly from Service; each call either starts one capture
    ''' or does nothing, then schedules the next call.
    ''' </summary>
    Private Sub UpdateGraphics()
        Try
            ' Each tick drops the old timer and the Finally block starts a new one while the
            ' service runs. So only one timer is pending, and the next tick comes
            ' Config.IntervalScan ms after this one ends, even after an exception.
            If scanTimer IsNot Nothing Then
                scanTimer.IsEnabled = False
                scanTimer.Stop()
                scanTimer = Nothing
            End If

            'check and get values for next run for countercounteraspect
            If currentActiveCategory = "" Then
                getSystemAspectCount()
            End If
            ' While a capture is still running (isDone False), or the service is stopped, the tick
            ' does no work and only re-arms the timer.
            If snapShot.isDone = True And serviceReady = True Then
                abbAspect = Nothing 'clear current aspect
                If currentActiveCategory <> "" Then
                    ' The counter is the index into abbAspects and advances by AspectSequence per
                    ' snapshot; the label shows it offset by IndexDisplayOffset. Past the end, the
                    ' category is reset to AspectStart and the next eligible category is chosen.
                    If snapCounterAspects.Item(currentActiveCategory) < aspectCount - Config.AspectSequence Then
                        snapCounterAspects.Item(currentActiveCategory) = snapCounterAspects.Item(currentActiveCategory) + Config.AspectSequence
                        abbAspect = abbAspects.Item(snapCounterAspects.Item(currentActiveCategory)) 'get current aspect to be applied in the user control
                        abbObject = abbAspect.Object

                        lblFile.Content = abbAspect.AspectCategory.Name & Config.InstanceMarker & (snapCounterAspects.Item(currentActiveCategory) + Config.IndexDisplayOffset).ToString _
                         & Config.ServiceSeparator & aspectCount & Config.ContainerDot & abbObject.Name & Config.ServiceSeparator & abbAspect.Name
                    Else
                        ' The finished category is reset before getSystemAspectCount runs, and the
                        ' first aspect of whatever category it picks is taken on this same tick.
                        snapCounterAspects.Item(currentActiveCategory) = Config.AspectStart
                        getSystemAspectCount()
                        If currentActiveCategory <> "" Then
                            snapCounterAspects.Item(currentActiveCategory) = snapCounterAspects.Item(currentActiveCategory) + Config.AspectSequence
                            abbAspect = abbAspects.Item(snapCounterAspects.Item(currentActiveCategory)) 'get current aspect to be applied in the user control
                            abbObject = abbAspect.Object

                            lblFile.Content = abbAspect.AspectCategory.Name & Config.InstanceMarker & (snapCounterAspects.Item(currentActiveCategory) + Config.IndexDisplayOffset).ToString _
                            & Config.ServiceSeparator & aspectCount & Config.ContainerDot & abbObject.Name & Config.ServiceSeparator & abbAspect.Name
                        End If

                    End If
                End If
                ' No category is left, so the run ends. Clearing archiveReady makes the next start
                ' rebuild the counters and archive again. Finally still runs after the Return, but
                ' the stop has already cleared serviceReady, so no new timer starts.
                If currentActiveCategory = "" Then
                    lblFile.Content = Config.PendingFinalRun
                    archiveReady = False
                    ProgrammaticallyStopService(Config.IsContinued)
                    Return
                End If

                ' Cleared before the capture, so later ticks skip until the snapshot window sets
                ' it back to True.
                snapShot.isDone = False
                snapShot.GetGraphic(abbObject, abbAspect, objmgr, snapshotList.Item(currentActiveCategory))
            End If

        Catch ex As Exception
            ' The label, category and aspect name are logged after the exception so the failing
            ' aspect can be found; the scan goes on at the next tick.
            My.Application.Log.WriteEntry(Config.AspectScanException, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
            My.Application.Log.WriteEntry(lblFile.Content)
            My.Application.Log.WriteEntry(currentActiveCategory, TraceEventType.Information)
            My.Application.Log.WriteEntry(abbAspect?.Name, TraceEventType.Information)
        Finally
            Try
                ' The timer is re-armed only while serviceReady is True, so any stop breaks the
                ' chain of ticks. A failure here ends the scan, which is why it is logged as
                ' incomplete.
                If serviceReady = True Then
                    scanTimer = New DispatcherTimer
                    AddHandler scanTimer.Tick, AddressOf Me.UpdateGraphics
                    scanTimer.Interval = New TimeSpan(0, 0, 0, 0, Config.IntervalScan)
                    scanTimer.Start()
                End If
            Catch exc As Exception
                My.Application.Log.WriteEntry(Config.FinalTickError, TraceEventType.Error)
                My.Application.Log.WriteException(exc)
                My.Application.Log.WriteEntry(lblFile.Content)
                My.Application.Log.WriteEntry(currentActiveCategory, TraceEventType.Error)
                My.Application.Log.WriteEntry(abbAspect?.Name, TraceEventType.Error)
                My.Application.Log.WriteEntry(Config.AspectScanIncomplete, TraceEventType.Error)

            End Try


        End Try

    End Sub

    ''' <summary>
    ''' The same button starts and stops the scan, because Service flips serviceReady on each click.
    ''' </summary>
    Private Sub BtnStart_Click(sender As Object, e As RoutedEventArgs) Handles BtnStart.Click
        Try
            CheckSnapshotList()
            Service()
        Catch ex As Exception
            My.Application.Log.WriteEntry(Config.ServiceStartError, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the category list shown in LblMac, one padded name, marker and aspect count per
    ''' line, and creates a counter at AspectStart for each category that has aspects. Nothing is
    ''' rebuilt while archiveReady is True.
    ''' </summary>
    Private Sub CheckSnapshotList()
        Dim categoryAspects As ABBAspects
        If archiveReady = False Then
            LblMac.Text = ""
            currentActiveCategory = ""
            snapCounterAspects.Clear()

            For Each category In snapshotList.Keys
                Try
                    categoryAspects = abbSystem.AspectCategories.Item(category).Aspects


                    If snapshotList.Item(category) = Config.ARCHIVE_UP Or snapshotList.Item(category) = Config.UP Then
                        categoryAspects.IncludeInheritedAspects(True)
                    Else
                        categoryAspects.IncludeInheritedAspects(False)
                    End If

                    LblMac.Text = LblMac.Text & Environment.NewLine & abbSystem.AspectCategories.Item(category).Name.PadRight(Config.AspectCategoryFill) & Config.InstanceMarker & categoryAspects.Count.ToString
                    ' Categories with no aspects, or whose lookup throws (logged below), get no
                    ' counter and are never scanned.
                    If categoryAspects.Count > 0 Then
                        snapCounterAspects.Add(category, Config.AspectStart)
                    End If
                Catch ex As Exception
                    My.Application.Log.WriteEntry(category, TraceEventType.Warning)
                    My.Application.Log.WriteException(ex)
                End Try

            Next

            categoryAspects = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Sets the button caption and the running or stopped labels from serviceReady.
    ''' </summary>
    Private Sub UpdateServiceButton()
        If serviceReady = True Then
            BtnStart.Content = Config.ServiceStop
            lblStop.Visibility = Visibility.Hidden
            lblRunning.Visibility = Visibility.Visible
        Else
            BtnStart.Content = Config.ServiceStart
            lblStop.Visibility = Visibility.Visible
            lblRunning.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Flips serviceReady. On the first start of a run it archives earlier output and sets every
    ''' counter to IntervalStart, which replaces the AspectStart value set by CheckSnapshotList. If
    ''' the service is now running, the first scan step starts at once instead of waiting a full
    ''' interval.
    ''' </summary>
    Private Sub Service()
        Try
            serviceReady = Not serviceReady

            UpdateServiceButton()

            If archiveReady = False Then
                archiveReady = True

                Dim archiveFiles() As String
                Dim renameFile As String
                Dim currentFile As String
                ' Moves each top-level file into the ArchivePath subfolder by replacing the folder
                ' prefix in its full path. An existing archive copy is deleted first, so the
                ' newest file wins.
                archiveFiles = Directory.GetFiles(dataFolder)
                For Each currentFile In archiveFiles
                    renameFile = currentFile.Replace(dataFolder, dataFolder & Config.ArchivePath)
                    If File.Exists(renameFile) Then
                        File.Delete(renameFile)
                    End If

                    ' A file that cannot be moved is reported and logged, and the loop goes on
                    ' with the next file.
                    Try
                        File.Move(currentFile, renameFile)
                    Catch ex As Exception
                        MessageBox.Show(currentFile & " ARCHIVE files are currently being using by another process. Please close the application outside this service and remove the file")
                        My.Application.Log.WriteEntry(currentFile & " ARCHIVE files are currently being using by another process. Please close the application outside this service and remove the file", TraceEventType.Error)
                        My.Application.Log.WriteException(ex)
                    End Try
                Next

                ' The same archive step is repeated for the snapshot folder.
                archiveFiles = Directory.GetFiles(hSnapshotFolder)
                For Each currentFile In archiveFiles
                    renameFile = currentFile.Replace(hSnapshotFolder, hSnapshotFolder & Config.ArchivePath)
                    If File.Exists(renameFile) Then
                        File.Delete(renameFile)
                    End If

                    Try
                        File.Move(currentFile, renameFile)
                    Catch ex As Exception
                        MessageBox.Show(currentFile & " ARCHIVE files are currently being using by another process. Please close the application outside this service and remove the file")
                        My.Application.Log.WriteEntry(currentFile & " ARCHIVE files are currently being using by another process. Please close the application outside this service and remove the file", TraceEventType.Error)
                        My.Application.Log.WriteException(ex)
                    End Try
                Next
                For Each category In snapshotList.Keys
                    If snapCounterAspects.ContainsKey(category) Then
                        snapCounterAspects.Item(category) = Config.IntervalStart
                    End If
                Next
            End If


            If serviceReady = True Then
                UpdateGraphics()
            End If

        Catch ex As Exception
            MessageBox.Show(Config.ServiceError)
            My.Application.Log.WriteEntry(Config.ServiceGraphicError, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Closing through this button depends on Config.IsContinued; outside AudReport mode a False
    ''' value only stops the scan.
    ''' </summary>
    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
        ProgrammaticallyStopService(Config.IsContinued)
    End Sub

    ''' <summary>
    ''' Closes the window in AudReport mode or when told to; otherwise it only stops scanning and
    ''' updates the button, leaving the window open.
    ''' </summary>
    Private Sub ProgrammaticallyStopService(ByVal stopOverride As Boolean)
        If serviceMode = Config.AudReport Or stopOverride = True Then
            Close()
        Else
            serviceReady = False
            UpdateServiceButton()
        End If

    End Sub

    ''' <summary>
    ''' Every argument, including the executable path, is lowercased and checked against each Config
    ''' prefix, so a prefix written with capitals never matches. The value is the text after the
    ''' first "="; with no "=", IndexOf gives -1 and the whole argument is taken. The service and
    ''' interval values are lowercased, but the plant location keeps its case. A repeated argument
    ''' makes Add throw.
    ''' </summary>
    Private Function getConfiguration() As Dictionary(Of String, String)
        Dim arguments As New Dictionary(Of String, String)
        Dim value As String = ""
        Dim args As String() = Environment.GetCommandLineArgs()

        For Each arg As String In args
            If arg.ToLower.StartsWith(Config.plantlocation) Then
                value = arg.Substring(arg.IndexOf("=") + 1)
                arguments.Add(Config.BaseFolderKey, value)
            End If

            If arg.ToLower.StartsWith(Config.service) Then
                value = arg.Substring(arg.IndexOf("=") + 1).ToLower
                arguments.Add(Config.ServiceModeKey, value)
            End If

            If arg.ToLower.StartsWith(Config.loginterval) Then

                value = arg.Substring(arg.IndexOf("=") + 1).ToLower
                arguments.Add(Config.PrecisionKey, value)
            End If
        Next
        Return arguments
    End Function


    ''' <summary>
    ''' Resolves an assembly by its simple name, the text before the first comma in the full name.
    ''' Names starting with Config.xaml get Nothing, so the runtime's normal failure applies.
    ''' </summary>
    Private Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly

        Try
            Dim assemblyName = args.Name.Split(","c)(0)

            If assemblyName.StartsWith(Config.xaml) Then
                Return Nothing
            End If

            ' The search root is the plant folder environment variable followed by
            ' assemblyLocation.
            Dim partsFolder As String = System.Environment.GetEnvironmentVariable(Config.PlantFolderVariable) & Config.assemblyLocation

            ' The folder with VersionedFolder replaced by UnversionedFolder is searched first, then
            ' the unchanged one, and the first existing file is loaded. Nothing is returned when
            ' neither exists or any step throws.
            Dim unversionedPartsFolder = partsFolder.Replace(Config.VersionedFolder, Config.UnversionedFolder)

            For Each folder In {unversionedPartsFolder, partsFolder}
                Dim assemblyPath = folder & Config.appPartLocation & assemblyName & Config.appPartExt

                If File.Exists(assemblyPath) Then
                    Return Assembly.LoadFrom(assemblyPath)
                End If
            Next

        Catch exc As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Candidates are checked in order: license file in the license folder, license file beside the
    ''' executable, key file in the key folder, key file beside the executable.
    ''' </summary>
    Private Function GetLicenseKey() As String
        Dim licenseFiles As New List(Of String)
        licenseFiles.Add(licenseFolder & licenseFileName)
        licenseFiles.Add(currentDir & Config.appPartLocation & licenseFileName)
        licenseFiles.Add(keyFolder & keyFileName)
        licenseFiles.Add(currentDir & Config.appPartLocation & keyFileName)
        Return ReadFirstFile(licenseFiles)
    End Function

    ''' <summary>
    ''' Returns the full text of the first file in the list that exists, or an empty string when
    ''' none does.
    ''' </summary>
    Private Function ReadFirstFile(ByVal fileList As List(Of String)) As String
        For Each fileName As String In fileList
            If File.Exists(fileName) Then
                Return File.ReadAllText(fileName)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' While the hidden buttons are shown, any key clears the buffer. Otherwise, letter keys add
    ''' their name (Key.A adds "A"), D0 to D9 drop the leading "D" ("D7" adds "7"), and NumPad0 to
    ''' NumPad9 drop "NumPad" ("NumPad3" adds "3"); other keys add nothing. The buttons appear when
    ''' the buffer ends with debugCode.
    ''' </summary>
    Private Sub Window_KeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles Me.KeyUp
        If BtnHide.Visibility = Visibility.Visible Then
            _typedKeys = ""
            Return
        End If

        If e.Key >= Key.A And e.Key <= Key.Z Then
            _typedKeys = _typedKeys & e.Key.ToString
        End If

        If e.Key >= Key.D0 And e.Key <= Key.D9 Then
            'Checks if keyboard is on a number and adds them to the End
            _typedKeys = _typedKeys & e.Key.ToString.Substring(1)
        End If

        If e.Key >= Key.NumPad0 And e.Key <= Key.NumPad9 Then
            'Checks if keyboard is on a number and adds them to the End
            _typedKeys = _typedKeys & e.Key.ToString.Substring(6)
        End If

        If _typedKeys.EndsWith(debugCode) Then
            BtnHide.Visibility = Visibility.Visible
            BtnFileDecrypt.Visibility = Visibility.Visible
        Else
            BtnHide.Visibility = Visibility.Hidden
            BtnFileDecrypt.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Hides the buttons again and empties the buffer, so the code must be typed in full to show
    ''' them.
    ''' </summary>
    Private Sub BtnHide_Click(sender As Object, e As RoutedEventArgs) Handles BtnHide.Click
        BtnHide.Visibility = Visibility.Hidden
        BtnFileDecrypt.Visibility = Visibility.Hidden
        _typedKeys = ""
    End Sub

    ''' <summary>
    ''' Empties the decrypt folder, or creates it, then writes a plain-text copy of each top-level
    ''' data file under the same file name. The first failure stops the loop and is shown and
    ''' logged.
    ''' </summary>
    Private Sub BtnFileDecrypt_Click(sender As Object, e As RoutedEventArgs) Handles BtnFileDecrypt.Click
        Me.Cursor = Input.Cursors.Wait
        If Directory.Exists(decryptFolder) Then
            For Each filename In Directory.GetFiles(decryptFolder)
                File.Delete(filename)
            Next
        Else
            Directory.CreateDirectory(decryptFolder)
        End If

        Dim dataFiles() As String = Directory.GetFiles(dataFolder)
        Try
            For Each filename In dataFiles
                Dim fileData As String = snapShot.Decrypt(filename, decryptionKey)
                ' The output name is the part of the path after dataFolder, appended to
                ' decryptFolder.
                Using writer As New IO.StreamWriter(decryptFolder & filename.Substring(dataFolder.Length), False)
                    writer.WriteLine(fileData)
                End Using
            Next
        Catch ex As Exception
            Me.Cursor = Nothing
            MessageBox.Show(ex.Message)
            My.Application.Log.WriteException(ex)
            Return
        End Try

        Me.Cursor = Nothing
        MessageBox.Show("Complete")

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' Counters go back to IntervalStart, the scan timer stops, and the 800xA references are
        ' dropped before the object manager and snapshot window are disposed.
        For Each category As String In snapshotList.Keys
            If snapCounterAspects.ContainsKey(category) Then
                snapCounterAspects.Item(category) = Config.IntervalStart
            End If
        Next

        ' Close runs this handler synchronously, even from inside UpdateGraphics, so clearing
        ' serviceReady here stops that call's Finally block from starting a new timer.
        serviceReady = False
        If scanTimer IsNot Nothing Then
            scanTimer.Stop()
        End If
        abbSystem = Nothing
        systems = Nothing
        abbAspect = Nothing
        abbAspects = Nothing

        If objmgr IsNot Nothing Then
            objmgr.Dispose()
        End If
        If snapShot IsNot Nothing Then
            snapShot.Dispose()
        End If

    End Sub


End Class
End Namespace
