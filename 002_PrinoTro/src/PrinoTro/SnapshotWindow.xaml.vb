Imports System.IO
Imports System.IO.Packaging
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports ABB.xA.Core
Imports ABB.xA.Core.AspectObjects
Imports ABB.xA.ProcessGraphics.Design
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports ABB.xA.ProcessGraphics.GDLSupport
Imports App.Security

Namespace PrinoTro
Partial Public Class SnapshotWindow
    Inherits Window
    Implements AfwDynamicGraphics.IViewPanelHost, IDisposable


    ''' <summary>
    ''' Holds the bitmap that CaptureCanvas renders from the canvas, which the capture tick then
    ''' encodes as PNG; CaptureCanvas sets it to Nothing when rendering fails.
    ''' </summary>
    Private myBitmapImage As BitmapSource
    ''' <summary>
    ''' Lower bound for the scaled graphic width in GetGraphic; it is also the width the scaled
    ''' graphic must exceed before the user label is added under it.
    ''' </summary>
    Private Const MinimumSnapshotWidth As Integer = 425
    Private Const MinimumGraphicWidth As Integer = 110

    ''' <summary>
    ''' Root content of the window, attached in the constructor; GetGraphic puts the viewer control
    ''' and the optional label on it, and CaptureCanvas renders it.
    ''' </summary>
    Friend SnapshotCanvas As New Canvas
    ''' <summary>
    ''' Scaled size of the graphic (element size times SFPrecision); GetGraphic later enlarges it by
    ''' 92 and 10, and CaptureCanvas uses the enlarged values as the bitmap size.
    ''' </summary>
    Dim canvas1Height As Double
    Dim canvas1Width As Double
    ''' <summary>
    ''' GetGraphic hosts and captures the viewer only while this equals String.Empty, its initial
    ''' value; any other value makes it mark the graphic done without capturing.
    ''' </summary>
    Dim XpsPages As String = String.Empty
    Dim graphicsViewerControl As AfwDynamicGraphics.GraphicsViewerControl
    ''' <summary>
    ''' One-shot timer; StartCaptureTimer creates it and its tick handler stops it and unhooks
    ''' itself before capturing.
    ''' </summary>
    Private captureTimer As DispatcherTimer
    Private dcElement As ABB.xA.ProcessGraphics.Design.Element
    Private elementStorage As ElementStorage
    Private systemAccessAdapter As ABB.xA.ProcessGraphics.Adapter.Implementation.SystemAccessAdapter
    Private viewAspectCombination As IAspect
    Private myObject As Afw.Interop.ABBObjectAutomationInterfaces.ABBObject
    Private myAspect As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect
    Private aspectReference As AspectRef
    ''' <summary>
    ''' The same password encrypts the description file in GetGraphic and decrypts it in HasChanged,
    ''' so the stored modification line can only match when the password is unchanged between runs.
    ''' </summary>
    Private sCryptoPasswd As String
    ''' <summary>
    ''' Set True when work on the current graphic ends: when it is unchanged, on the error paths, or
    ''' at the end of the capture tick whether the PNG was written or not.
    ''' </summary>
    Public isDone As Boolean
    ''' <summary>
    ''' These two identifiers are passed to the viewer factory in GetGraphic; which one is used
    ''' depends on the aspect category and the code.
    ''' </summary>
    Private elementInstanceReference As ABB.xA.ProcessGraphics.Types.IElementInstanceReference
    Private EntityGuid As ABB.xA.ProcessGraphics.Types.IGenericElementId
    Private LogOnUser As String
    ''' <summary>
    ''' Both folders are joined to file names with String.Concat and no separator, so each path must
    ''' already end with a directory separator.
    ''' </summary>
    Private dataFolder As String
    Private snapshotFolder As String
    Private recipeFileName As String
    ''' <summary>
    ''' Offsets used when the Viewbox is arranged in RenderBitmapSource; GetGraphic resets them to 0
    ''' and BarHeight before each capture.
    ''' </summary>
    Private captureLeft As Double
    Private captureTop As Double
    ''' <summary>
    ''' Scale from element units to window units; GetGraphic recomputes it from 10 for every
    ''' graphic, so the initial 492 is always overwritten before use.
    ''' </summary>
    Dim SFPrecision As Double = 492
    ''' <summary>
    ''' Ratio PrecisionWidth / SFPrecision, computed in GetGraphic; RenderBitmapSource multiplies
    ''' both the pixel size and the DPI by it.
    ''' </summary>
    Dim Zoom As Double = 500
    Private Const BarHeight As Double = 44

    Dim PrecisionWidth As Integer
    Dim strCode As String
    ''' <summary>
    ''' When True, the capture tick always waits the full number of intervals, even if the viewer
    ''' control has already loaded.
    ''' </summary>
    Dim ModelMode As Boolean
    ''' <summary>
    ''' Interval is the maximum number of wait steps and Timer is the length of each step in ms; the
    ''' defaults 10 and 200 give a wait of at most 2 seconds.
    ''' </summary>
    Private ConfigValueInterval As Integer
    Private ConfigValueTimer As Integer

    ''' <summary>
    ''' Reads the settings before InitializeComponent, then adds the snapshot canvas as the window
    ''' content, so it must run before GetGraphic uses SnapshotCanvas.
    ''' </summary>
    Sub New(password As String, dataPath As String, snapshotPath As String, Precision As Integer, Email As String)
        PrecisionWidth = Precision
        dataFolder = dataPath
        snapshotFolder = snapshotPath
        LogOnUser = Email
        ' The Boolean default selects the Boolean overload, so the setting must parse as True or
        ' False.
        ModelMode = GetConfigValueOrDefault("ModelMode", True)
        ConfigValueInterval = GetConfigValueOrDefault("Interval", 10)
        ConfigValueTimer = GetConfigValueOrDefault("Timer", 200)
        InitializeComponent()
        sCryptoPasswd = password
        SnapshotCanvas.Margin = New Thickness(3)
        SnapshotCanvas.Background = Brushes.Transparent
        ' AddChild on a Window sets its single Content, so the canvas is the only root element
        ' that is later captured.
        AddChild(SnapshotCanvas)
    End Sub

    ''' <summary>
    ''' A key that is missing or not a valid integer yields the default; for example "abc" or "12.5"
    ''' for Interval both give 10.
    ''' </summary>
    Public Function GetConfigValueOrDefault(key As String, defaultValue As Integer) As Integer
        If ConfigurationManager.AppSettings(key) IsNot Nothing Then
            Dim value As Integer

            If Integer.TryParse(ConfigurationManager.AppSettings(key), value) Then
                Return value
            End If
        End If

        Return defaultValue
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts only "True" or "False" in any letter case, so a value such as "1"
    ''' or "yes" falls back to the default.
    ''' </summary>
    Public Function GetConfigValueOrDefault(key As String, defaultValue As Boolean) As Boolean
        If ConfigurationManager.AppSettings(key) IsNot Nothing Then
            Dim value As Boolean

            If [Boolean].TryParse(ConfigurationManager.AppSettings(key), value) Then
                Return value
            End If
        End If

        Return defaultValue
    End Function


    ''' <summary>
    ''' Returns False only when the prefixed description file and a non-empty prefixed PNG both
    ''' exist and the decrypted description holds the current modification line, read from character
    ''' 44 onward; in that case both files are renamed without the ReplayFileName prefix. Every
    ''' other case returns True, so GetGraphic rebuilds the graphic.
    ''' </summary>
    Public Function HasChanged(ByVal fileName As String) As Boolean
        ' Built the same way as the first line GetGraphic writes into the description, so an
        ' unchanged aspect modification time gives an identical string.
        Dim modificationLine As String = My.Settings.ReplayDefaultUMF.ToString & myAspect.ModificationTime

        ' Both names carry the ReplayFileName prefix, unlike the files GetGraphic and the capture
        ' tick write, which are named directly after the folder.
        Dim descriptionFile As String = String.Concat(dataFolder, My.Settings.ReplayFileName, fileName)
        Dim pictureFile As String = String.Concat(snapshotFolder, My.Settings.ReplayFileName, fileName.Replace(".xaml", ".png"))

        If Not File.Exists(descriptionFile) Then
            Return True
        Else
            'Needs to check if the modification line is the same as before
            If Not File.Exists(pictureFile) OrElse New FileInfo(pictureFile).Length <= 0 Then
                Return True
            Else
                ' A wrong password or a corrupt file makes Decrypt return the DecryptError
                ' resource text instead of throwing, which then fails the comparison and forces a
                ' rebuild.
                Dim content As String = Decrypt(descriptionFile, sCryptoPasswd)
                If content.Length > 44 Then
                    Dim storedModificationLine As String = content.Substring(44, modificationLine.Length)
                    If storedModificationLine = modificationLine Then
                        ' Removing the folder-plus-prefix part from the path drops only the
                        ' prefix; File.Move throws when the target already exists, and that
                        ' exception reaches the outer handler in GetGraphic.
                        File.Move(descriptionFile, descriptionFile.Replace(String.Concat(dataFolder, My.Settings.ReplayFileName), dataFolder))
                        File.Move(pictureFile, pictureFile.Replace(String.Concat(snapshotFolder, My.Settings.ReplayFileName), snapshotFolder))
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If

            End If
        End If

    End Function


    ''' <summary>
    ''' Builds a safe file name, returns early when HasChanged reports no change, then resolves the
    ''' aspect, recreates the adapter and element storage, sizes the window, writes an encrypted
    ''' text description of the element, and hosts the viewer control. The PNG is written later by
    ''' the capture timer on the dispatcher, after this method has returned.
    ''' </summary>
    Public Sub GetGraphic(ByVal myObject As Afw.Interop.ABBObjectAutomationInterfaces.ABBObject, ByVal myAspect As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect, ByVal objectManager As ABB.xA.Core.AspectObjects.IDisposableObjectManager, Code As String)

        Dim convFileName As String = ""
        Dim strFileName As String

        Try

            Me.myObject = myObject
            Me.myAspect = myAspect
            strCode = Code

            ' Object name, aspect name, object id and aspect id joined by PathSeparator; the two
            ' ids keep names of different object and aspect pairs apart.
            strFileName = String.Concat(myObject.Name(), My.Resources.PathSeparator, myAspect.Name(), My.Resources.PathSeparator, myObject.id().ToString(), My.Resources.PathSeparator, myAspect.id().ToString(), ".xaml")
            ' Each resource sequence is replaced with PathSeparator; the capture tick repeats the
            ' same replacements so its PNG name differs only in the extension.
            convFileName = strFileName.Replace(My.Resources.SpecialCrF, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCrT, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialBSL, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialSSL, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCLN, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialDOT, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR & My.Resources.SpecialWTR, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialSSPC, My.Resources.PathSeparator) ' Fix possible characters that may lead to error

            If Not HasChanged(convFileName) Then
                isDone = True
                Exit Sub
            End If

            aspectReference = Nothing
            ' The reference is rebuilt from the aspect's own object id and aspect id for the
            ' lookup below.
            aspectReference = New AspectRef(myAspect.Object.id, myAspect.id)

            viewAspectCombination = Nothing
            ' Clearing detaches the previous viewer control from the canvas before it is disposed
            ' below.
            SnapshotCanvas.Children.Clear()
            Try

                ' If the aspect cannot be resolved, only the file name is logged as a warning and
                ' the graphic is marked done.
                viewAspectCombination = objectManager.AspectObjectsOperations.GetAspect(aspectReference.ObjectId, aspectReference.AspectId)

            Catch ex As Exception

                My.Application.Log.WriteEntry(convFileName, TraceEventType.Warning)


                isDone = True
                Exit Sub
            End Try

            ' Releases the viewer from the previous graphic so the window never keeps two viewers
            ' when it is reused.
            If Not graphicsViewerControl Is Nothing Then
                Dim d As IDisposable = TryCast(graphicsViewerControl, IDisposable)
                If Not d Is Nothing Then
                    d.Dispose()
                End If
                graphicsViewerControl.Dispose()
                graphicsViewerControl = Nothing
            End If


            If Not systemAccessAdapter Is Nothing Then
                Dim s As IDisposable = TryCast(systemAccessAdapter, IDisposable)
                If Not s Is Nothing Then
                    s.Dispose()
                End If
                systemAccessAdapter.Dispose()
                systemAccessAdapter = Nothing
            End If

            Try
                ' The adapter is bound to the resolved aspect id in runtime mode; if it cannot be
                ' created, the graphic is logged and marked done.
                systemAccessAdapter = New SystemAccessAdapter(objectManager.Context, viewAspectCombination.Id, ABB.xA.ProcessGraphics.Adapter.Implementation.OperationalMode.Runtime, Nothing)
            Catch ex As Exception
                My.Application.Log.WriteEntry(convFileName, TraceEventType.Warning)
                My.Application.Log.WriteException(ex)
                isDone = True
                Return
            End Try


            Dim query As String = ""
            Dim scode As String
            Dim p As Integer

            Try

                ' Element storage is created per call from the current object manager; the
                ' previous one is disposed first.
                If (Not elementStorage Is Nothing) Then
                    elementStorage.Dispose()
                    elementStorage = Nothing
                End If
                If (Not dcElement Is Nothing) Then
                    dcElement = Nothing
                End If
                elementStorage = New ElementStorage(objectManager)
                dcElement = elementStorage.GetElement(viewAspectCombination)

                Dim lWidth As Integer = My.Computer.Screen.Bounds.Width
                Dim lHeight As Integer = My.Computer.Screen.Bounds.Height


                ' Example: an element 30 wide and 20 high on a 1920x1080 screen gives 30*10=300 <
                ' 425, so SFPrecision=425/30≈14.17; 30*14.17=425 fits 1920 and 20*14.17≈283 fits
                ' 880, so 14.17 is kept.
                SFPrecision = 10 'Sets a typical distance that will be covered by each snapshot.

                If dcElement.Width * SFPrecision < MinimumSnapshotWidth Then
                    SFPrecision = MinimumSnapshotWidth / dcElement.Width
                End If

                ' The width cap comes after the minimum, so on a narrow screen the screen limit
                ' wins over MinimumSnapshotWidth.
                If (dcElement.Width * SFPrecision > lWidth) Then
                    SFPrecision = lWidth / dcElement.Width 'Makes sure that our snapshot is not bigger than the user screen. We can see graphics that are wider than the screen.
                End If

                If (dcElement.Height * SFPrecision > lHeight - 200) Then
                    SFPrecision = (lHeight - 200) / dcElement.Height 'Makes sure that our snapshot is not longer than the user screen. 200 is to account for the windows bars
                End If

                ' The canvas is larger than the scaled graphic by 360 and 70, which leaves room
                ' around the viewer and the label.
                SnapshotCanvas.Width = dcElement.Width * SFPrecision + 360
                SnapshotCanvas.Height = dcElement.Height * SFPrecision + 70

                canvas1Width = dcElement.Width * SFPrecision
                canvas1Height = dcElement.Height * SFPrecision

                ' The window itself takes the scaled graphic size; the viewer is later resized to
                ' this same size.
                Height = dcElement.Height * SFPrecision
                Width = dcElement.Width * SFPrecision

                ' After these two steps SFPrecision equals PrecisionWidth; with PrecisionWidth 20
                ' and SFPrecision 14.17, Zoom≈1.41 and the stored precision becomes 20.
                Zoom = PrecisionWidth / SFPrecision
                SFPrecision = SFPrecision * Zoom

                captureLeft = 0.0
                captureTop = BarHeight

                ' This first line holds the aspect modification time that HasChanged compares on a
                ' later run.
                scode = (My.Settings.ReplayDefaultUMF.ToString + myAspect.ModificationTime.ToString) + Environment.NewLine
                scode += (String.Concat(My.Resources.ReplayDefaultObject, myObject.Name()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultAspect, myAspect.Name()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultObjectId, myObject.id().ToString()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultAspectId, myAspect.id().ToString()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultCategory, myAspect.AspectCategory.Name) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultCustomView, dcElement.GetCustomViewSelection().GetPresentation(False, False, False, False) + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultPresMode, dcElement.PresentationMode.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultObjAware, dcElement.ObjectAware.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultWidth, dcElement.Width.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultHeight, dcElement.Height.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultPrecision, SFPrecision.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultSFactor, Environment.NewLine))

                ' The resolution written is always 96, matching the base DPI that
                ' RenderBitmapSource multiplies by Zoom.
                scode += (String.Concat(My.Resources.ReplayDefaultResolution, (96.0).ToString() + Environment.NewLine))

                scode += (String.Concat(My.Resources.ReplayDefaultHasVAIC, Environment.NewLine))


                ' A blank line separates the header block from the variable and view sections.
                query = scode + Environment.NewLine

                p = 0
                ' Writes one line per expression variable with its name and the presentation of
                ' its expression.
                If (dcElement.ExpressionVariables.Count > 0) Then
                    query += Environment.NewLine
                    While (p < dcElement.ExpressionVariables.Count)
                        query = String.Concat(query, My.Resources.ReplayDefaultExpressionVariable, dcElement.ExpressionVariables.Item(p).Name, My.Resources.ReplayDefaultEVariable, dcElement.ExpressionVariables.Item(p).Expression.GetPresentation(True, False, True, False), Environment.NewLine)
                        p = p + 1
                    End While
                End If

                ' Setting CurrentView switches which graphic items are listed, so each view gets
                ' its own section of item and property lines.
                For m As Integer = 0 To dcElement.NumberOfViews - 1
                    dcElement.CurrentView = m

                    query += Environment.NewLine
                    query = String.Concat(query, My.Resources.ReplayDefaultView, dcElement.CurrentView.ToString, Environment.NewLine)

                    p = 0
                    ' The p runs through objects inside the Dynamic Element
                    While p < dcElement.GraphicItems.Count

                        Dim i As Integer = 0
                        Dim first As Boolean = False
                        ' Each item is cast to DynamicPropertiesItem; an item of another type
                        ' throws and, through the handler below, abandons the whole description.
                        Do While i < CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Properties.Count ' The i runs the properties inside each object

                            scode = CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Properties.Item(i).Name()

                            ' The item header with name and type is written once, just before its
                            ' first property, so an item with no properties writes nothing.
                            If Not first Then
                                query += Environment.NewLine
                                first = True
                                query = String.Concat(query, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Name(), My.Resources.ReplayDefaultType, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).TypeName(), Environment.NewLine)
                            End If
                            ' A property whose value cannot be presented is skipped and its line
                            ' is left out of the description.
                            Try
                                query = String.Concat(query, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Name(), My.Resources.ReplayDefaultProp, scode, My.Resources.ReplayDefaultEVariable, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Properties.Item(i).Value.GetPresentation(True, False, True, False), Environment.NewLine)
                            Catch ex As Exception
                            End Try
                            i = i + 1
                        Loop
                        p = p + 1
                    End While
                Next

                ' Returns to the first view before the viewer is created, so that view is the one
                ' captured.
                dcElement.CurrentView = 0
                query += Environment.NewLine
                query += Environment.NewLine
                query += Environment.NewLine
                query += Environment.NewLine
                query += Environment.NewLine

                If systemAccessAdapter Is Nothing Then
                    isDone = True
                Else
                    Dim spec As New Special
                    ' Engineering aspects and the FER3 and FRE3 codes get a viewer built from
                    ' EntityGuid, all others from elementInstanceReference.
                    If myAspect.AspectCategory.Name = "Engineering" Or Code = "FER3" Or Code = "FRE3" Then
                        spec.GetGraphicsViewerControl(systemAccessAdapter, graphicsViewerControl, EntityGuid, AddressOf DisplayMessage)
                    Else
                        spec.GetGraphicsViewerControl(systemAccessAdapter, graphicsViewerControl, elementInstanceReference, AddressOf DisplayMessage)
                    End If

                    spec = Nothing
                End If

                ' When no viewer control exists here, nothing is captured, isDone is not set in
                ' this branch, and the description is still written below.
                If graphicsViewerControl IsNot Nothing Then

                    If XpsPages = String.Empty Then
                        'no has errors con instanciate graphic in scada view
                        graphicsViewerControl.ActionTopOfTabs()

                        ' The window is its own host, so the host members at the end of the class
                        ' answer the viewer's queries.
                        graphicsViewerControl.SetHost(Me)
                        graphicsViewerControl.Margin = New Thickness(3)

                        ' The viewer fills the window size and is capped at the scaled graphic
                        ' size, which is the same pair of values.
                        graphicsViewerControl.Resize(New System.Windows.Size(Width, Height)) ' I might have to check the dcElement, if the Aspect is even there
                        graphicsViewerControl.MaxWidth = canvas1Width
                        graphicsViewerControl.MaxHeight = canvas1Height
                        graphicsViewerControl.Background = Brushes.LightGray

                        SnapshotCanvas.Children.Clear()
                        SnapshotCanvas.Children.Add(graphicsViewerControl)
                        ' The viewer sits 3 units from the left and 25 from the top of the canvas.
                        Canvas.SetLeft(graphicsViewerControl, 3)
                        Canvas.SetTop(graphicsViewerControl, 25)

                        If canvas1Width > MinimumSnapshotWidth Then
                            Dim label1 As New System.Windows.Controls.Label
                            label1.Background = Brushes.Transparent
                            label1.Padding = New Thickness(0)
                            label1.FontSize = 22
                            label1.Height = 36
                            label1.Foreground = Brushes.Blue
                            label1.Content = My.Resources.Copyright + LogOnUser
                            Canvas.SetLeft(label1, 3.0)
                            Canvas.SetTop(label1, canvas1Height)

                            SnapshotCanvas.Children.Add(label1)
                        End If

                        ' CaptureCanvas renders at these enlarged values, so the bitmap is 10
                        ' units wider and 92 taller than the scaled graphic, before Zoom is
                        ' applied.
                        canvas1Height += 92
                        canvas1Width += 10

                        ' Capture waits for the timer so the viewer can load; GetGraphic returns
                        ' before the PNG exists.
                        StartCaptureTimer()


                    Else
                        'has issues with this dco do not generate report
                        isDone = True
                    End If

                End If

                ' The description is written without the ReplayFileName prefix, whether or not a
                ' viewer was hosted.
                convFileName = String.Concat(dataFolder, convFileName)

                Using writer As New StreamWriter(convFileName, False)
                    ' The whole description is encrypted as a single string with the same password
                    ' HasChanged later uses to decrypt it.
                    writer.WriteLine(New StringCipher(sCryptoPasswd).Encrypt(query))
                End Using

            Catch ex As Exception
                ' Any failure while building the description or hosting the viewer logs the file
                ' name and the exception, then marks the graphic done.
                My.Application.Log.WriteEntry(convFileName, TraceEventType.Error)
                My.Application.Log.WriteException(ex)
                isDone = True
                Exit Sub
            End Try

        Catch ex As Exception
            ' The outer handler also covers file naming and HasChanged, including a failed
            ' File.Move.
            My.Application.Log.WriteEntry(My.Resources.GraphicError, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
            My.Application.Log.WriteEntry(convFileName, TraceEventType.Error)
            isDone = True
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Reads the whole file and decrypts it; a CryptographicException gives the DecryptError
    ''' resource text, while other exceptions reach the caller.
    ''' </summary>
    Public Function Decrypt(ByVal fileName As String, ByVal password As String) As String

        Dim reader As New StreamReader(fileName)
        Dim content As String = reader.ReadToEnd()

        reader.Close()
        Dim text As String
        Dim cipher As New StringCipher(password)
        Try
            text = cipher.Decrypt(content)

        Catch ex As CryptographicException
            text = My.Resources.DecryptError

        End Try
        Return text
    End Function

    ''' <summary>
    ''' Registers an in-memory package under the pack URI so an XpsDocument can use it, writes the
    ''' panel to XPS, takes the first page's visual and renders it into myBitmapImage. Any failure
    ''' leaves myBitmapImage as Nothing. The Finally block removes the package so the same URI can
    ''' be registered again on the next capture, because PackageStore.AddPackage rejects a URI that
    ''' is already registered.
    ''' </summary>
    Private Sub CaptureCanvas(ByVal panel As Panel)
        Dim uriSource As String = My.Resources.packUriPrefix

        Dim packUri As New Uri(uriSource)

        Try
            Dim pageVisual As Visual
            Using ms As New MemoryStream()
                Dim xpsPackage As Package = Package.Open(ms, FileMode.Create, FileAccess.ReadWrite)
                PackageStore.AddPackage(packUri, xpsPackage)
                Using xpsDoc As New XpsDocument(xpsPackage, CompressionOption.Normal, uriSource)

                    ' Children(0) must be the viewer control, which GetGraphic adds first after
                    ' clearing the canvas; otherwise the cast throws and is logged.
                    Dim context As AfwDynamicGraphics.Context = CType(panel.Children(0), AfwDynamicGraphics.GraphicsViewerControl).Context
                    pageVisual = CreateXpsDocument(xpsDoc, panel)
                    ' The bitmap takes the enlarged canvas1 size, not the full canvas size.
                    myBitmapImage = RenderBitmapSource(pageVisual, canvas1Width, canvas1Height)

                End Using
            End Using
        Catch ex As Exception
            My.Application.Log.WriteEntry(My.Resources.RepError, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
            myBitmapImage = Nothing
            Return
        Finally
            Try
                ' This runs even after the Return in the Catch block, so a failed capture still
                ' frees the URI.
                If PackageStore.GetPackage(packUri) IsNot Nothing Then
                    PackageStore.RemovePackage(packUri)
                End If
            Catch ex As Exception
                My.Application.Log.WriteEntry(My.Resources.RepError, TraceEventType.Error)
                My.Application.Log.WriteException(ex)
                My.Application.Log.WriteEntry(My.Resources.RepError + ex.StackTrace, TraceEventType.Error)
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when the visual is Nothing or either size is not positive. Pixel size and
    ''' DPI are both scaled by Zoom, so the image is still bmWidth by bmHeight in device-independent
    ''' units. For example, width 435 with Zoom 1.41 gives about 613 pixels at about 135 DPI.
    ''' </summary>
    Private Function RenderBitmapSource(ByVal bv As Visual, ByVal bmWidth As Double, ByVal bmHeight As Double) As BitmapSource
        Try

            If bv Is Nothing Then
                Return Nothing
            End If

            Dim rtb As RenderTargetBitmap = Nothing
            If bmWidth > 0 Then

                If bmHeight > 0 Then

                    rtb = New RenderTargetBitmap(Convert.ToInt32(bmWidth * Zoom), Convert.ToInt32(bmHeight * Zoom), 96 * Zoom, 96 * Zoom, PixelFormats.Pbgra32)

                    ' A RenderTargetBitmap does not neccessarily render all descendant elements (of a UserControl for instance). 
                    ' If the passed Visual is more complex than a single drawing, we need to create a ContentPresenter derivative and pass it to the 
                    ' RenderTargetBitmap's DrawVisual method.
                    Dim presenter As New ContentPresenter
                    presenter.Content = bv
                    presenter.Margin = New Thickness(3)
                    Dim viewbox As New Viewbox()
                    viewbox.Child = presenter
                    viewbox.Stretch = System.Windows.Media.Stretch.Fill
                    ' Stretch.Fill forces the content to exactly bmWidth by bmHeight; arranging at
                    ' captureLeft and captureTop moves it within the render target.
                    viewbox.Measure(New System.Windows.Size((bmWidth), (bmHeight)))
                    viewbox.Arrange(New Rect(captureLeft, captureTop, bmWidth, bmHeight))
                    viewbox.UpdateLayout()
                    rtb.Render(viewbox)


                End If
            End If

            Return rtb

        Catch ex As Exception
            ' The rethrow keeps only the text of the original exception; CaptureCanvas catches it
            ' and logs it.
            Throw New Exception(ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' The window that contains this window is the window itself, so the viewer sees it as its
    ''' host.
    ''' </summary>
    Public Function DewHost() As Window Implements AfwDynamicGraphics.IViewPanelHost.DewHost
        Return Window.GetWindow(Me)
    End Function

    ''' <summary>
    ''' Zoom changes reported by the viewer are ignored; the capture uses its own Zoom field.
    ''' </summary>
    Public Sub OnZoomFactorChanged(zoomFactor As Single) Implements AfwDynamicGraphics.IViewPanelHost.OnZoomFactorChanged

    End Sub

    ''' <summary>
    ''' Releases the element storage, canvas, viewer and adapter, then closes the window;
    ''' SnapshotCanvas is Nothing afterwards, so GetGraphic must not be called after Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If (Not elementStorage Is Nothing) Then
            elementStorage.Dispose()
            elementStorage = Nothing
        End If
        If (Not dcElement Is Nothing) Then
            dcElement = Nothing
        End If
        If (Not SnapshotCanvas Is Nothing) Then
            SnapshotCanvas.Children.Clear()
            SnapshotCanvas = Nothing
        End If
        If (Not graphicsViewerControl Is Nothing) Then
            Dim d As IDisposable = TryCast(graphicsViewerControl, IDisposable)
            If Not d Is Nothing Then
                d.Dispose()
            End If
            graphicsViewerControl.Dispose()
            graphicsViewerControl = Nothing
        End If
        If Not systemAccessAdapter Is Nothing Then
            Dim d2 As IDisposable = TryCast(systemAccessAdapter, IDisposable)
            If Not d2 Is Nothing Then
                d2.Dispose()
            End If
            systemAccessAdapter.Dispose()
            systemAccessAdapter = Nothing
        End If

        Me.Close()
    End Sub


    ''' <summary>
    ''' Runs once: it stops the timer and unhooks itself, waits for the viewer, captures the canvas,
    ''' and writes the PNG. Each wait step pushes a nested dispatcher frame that a
    ''' Background-priority timer ends after ConfigValueTimer ms, so loading and layout keep running
    ''' meanwhile. The loop ends early only when the control is loaded and ModelMode is False, and
    ''' otherwise stops after ConfigValueInterval steps.
    ''' </summary>
    Private Sub imageCaptureTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            captureTimer.Stop()
            captureTimer.IsEnabled = False
            RemoveHandler captureTimer.Tick, AddressOf imageCaptureTimer_Tick

            Dim n As Integer = 0
            Do While (graphicsViewerControl.IsLoaded = False Or ModelMode = True) AndAlso n < ConfigValueInterval ' Must wait until the control is fully loaded
                ' The dispatcher keeps running during the wait, so that the control can load.
                Dim frame As New DispatcherFrame()
                ' A DispatcherTimer built with a callback starts at once; the callback ends the
                ' nested frame and PushFrame returns.
                Dim wait As New DispatcherTimer(TimeSpan.FromMilliseconds(ConfigValueTimer), DispatcherPriority.Background, Sub(s, a) frame.Continue = False, Dispatcher)
                Dispatcher.PushFrame(frame)
                ' Stopping the step timer keeps it from firing again on a later frame.
                wait.Stop()
                n = n + 1
            Loop

            ' If the capture failed, myBitmapImage is Nothing and BitmapFrame.Create throws below;
            ' that is logged and the graphic is still marked done.
            CaptureCanvas(SnapshotCanvas)

            Dim encoder As New PngBitmapEncoder

            ' Built exactly like the description name in GetGraphic, with .png in place of .xaml,
            ' so the two files stay paired.
            Dim convFileName As String = String.Concat(myObject.Name(), My.Resources.PathSeparator, myAspect.Name(), My.Resources.PathSeparator, myObject.id().ToString(), My.Resources.PathSeparator, myAspect.id().ToString(), ".png")
            convFileName = convFileName.Replace(My.Resources.SpecialCrF, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCrT, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialBSL, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialSSL, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCLN, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialDOT, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR, My.Resources.PathSeparator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR & My.Resources.SpecialWTR, My.Resources.PathSeparator) ' Fix problems on UTF8
            convFileName = convFileName.Replace(My.Resources.SpecialSSPC, My.Resources.PathSeparator) ' Fix problems on UTF8

            convFileName = String.Concat(snapshotFolder, convFileName)
            ' FileMode.Create overwrites an existing PNG of the same name.
            Using stream As New FileStream(convFileName, FileMode.Create)
                encoder.Frames.Add(BitmapFrame.Create(myBitmapImage))
                encoder.Save(stream)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteEntry(My.Resources.Streaming, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
            My.Application.Log.WriteEntry(My.Resources.Streaming + ex.StackTrace, TraceEventType.Error)
        End Try
        ' Set after both success and failure, so the graphic is always marked done once the tick
        ' has run.
        isDone = True

    End Sub

    ''' <summary>
    ''' Replaces any earlier timer with a new 50 ms one-shot timer whose handler does the capture.
    ''' </summary>
    Private Sub StartCaptureTimer()
        Try
            If (Not captureTimer Is Nothing) Then

                captureTimer.IsEnabled = False
                captureTimer.Stop()
                captureTimer = Nothing

            End If
            captureTimer = New DispatcherTimer()
            AddHandler captureTimer.Tick, AddressOf imageCaptureTimer_Tick
            captureTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
            captureTimer.Start()

        Catch ex As Exception
            My.Application.Log.WriteEntry(My.Resources.Timer, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
            My.Application.Log.WriteEntry(My.Resources.Timer + ex.StackTrace, TraceEventType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Handler passed to the viewer factory; it ignores all viewer messages.
    ''' </summary>
    Private Sub DisplayMessage(messageType As AfwDynamicGraphics.DisplayMessageType, componentName As String, aspectName As String, showIcon As Boolean, overwriteEntry As Boolean)
    End Sub


    ''' <summary>
    ''' Writes the element as XPS with XpsDocumentWriter, then reads back the visual of page 0 from
    ''' the fixed document sequence; that visual, not the live element, is what gets rendered to the
    ''' bitmap.
    ''' </summary>
    Private Function CreateXpsDocument(ByVal doc As XpsDocument, ByVal myElements As System.Windows.UIElement) As System.Windows.Media.Visual
        Try
            Dim writer As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(doc)
            writer.Write(myElements)

            Return doc.GetFixedDocumentSequence().DocumentPaginator.GetPage(0).Visual

        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' The window reports itself as not active, not iconic and not visible to the viewer, and
    ''' ignores requests to activate it.
    ''' </summary>
    Public Function IsActiveForm() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsActiveForm
        Return False
    End Function

    Public Function IsIconic() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsIconic
        Return False
    End Function

    Public Function IsVisible() As Boolean Implements AfwDynamicGraphics.IViewPanelHost.IsVisible
        Return False
    End Function

    Public Sub ActivateForm() Implements AfwDynamicGraphics.IViewPanelHost.ActivateForm
    End Sub

End Class
End Namespace
