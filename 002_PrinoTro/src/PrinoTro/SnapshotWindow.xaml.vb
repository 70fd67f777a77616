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


    Private myBitmapImage As BitmapSource
    Private Const MinimumAssystWidth As Integer = 425
    Private Const MinimumGraphicWidth As Integer = 110

    Friend SnapshotCanvas As New Canvas
    Dim canvas1Height As Double
    Dim canvas1Width As Double
    Dim XpsPages As String = String.Empty
    Dim graphicsViewerControl As AfwDynamicGraphics.GraphicsViewerControl
    Private MediaTimer As DispatcherTimer
    Private dcElement As ABB.xA.ProcessGraphics.Design.Element
    Private elementStorage As ElementStorage
    Private systemAccessAdapter As ABB.xA.ProcessGraphics.Adapter.Implementation.SystemAccessAdapter
    Private viewAspectCombination As IAspect
    Private myObject As Afw.Interop.ABBObjectAutomationInterfaces.ABBObject
    Private myAspect As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect
    Private ABBAspectRefTFS As AspectRef
    Private sCryptoPasswd As String
    Public isDone As Boolean
    Private elementInstanceReference As ABB.xA.ProcessGraphics.Types.IElementInstanceReference
    Private EntityGuid As ABB.xA.ProcessGraphics.Types.IGenericElementId
    Private LogOnUser As String
    Private ReputationRecipes As String
    Private ReputationStream As String
    Private recipeFileName As String
    Private sBegin As Double
    Private sEnd As Double
    Dim SFPrecision As Double = 492
    Dim Zoom As Double = 500
    Private Const BarHeight As Double = 44

    Dim PrecisionWidth As Integer
    Dim strCode As String
    Dim ModelMode As Boolean
    Private ConfigValueInterval As Integer
    Private ConfigValueTimer As Integer

    Sub New(password As String, RepAssystInfo As String, RepAssystSnapshot As String, Precision As Integer, Email As String)
        PrecisionWidth = Precision
        ReputationRecipes = RepAssystInfo
        ReputationStream = RepAssystSnapshot
        LogOnUser = Email
        ModelMode = GetConfigValueOrDefault("ModelMode", True)
        ConfigValueInterval = GetConfigValueOrDefault("Interval", 10)
        ConfigValueTimer = GetConfigValueOrDefault("Timer", 200)
        InitializeComponent()
        sCryptoPasswd = password
        SnapshotCanvas.Margin = New Thickness(3)
        SnapshotCanvas.Background = Brushes.Transparent
        AddChild(SnapshotCanvas)
    End Sub

    Public Function GetConfigValueOrDefault(key As String, defaultValue As Integer) As Integer
        If ConfigurationManager.AppSettings(key) IsNot Nothing Then
            Dim value As Integer

            If Integer.TryParse(ConfigurationManager.AppSettings(key), value) Then
                Return value
            End If
        End If

        Return defaultValue
    End Function

    Public Function GetConfigValueOrDefault(key As String, defaultValue As Boolean) As Boolean
        If ConfigurationManager.AppSettings(key) IsNot Nothing Then
            Dim value As Boolean

            If [Boolean].TryParse(ConfigurationManager.AppSettings(key), value) Then
                Return value
            End If
        End If

        Return defaultValue
    End Function


    Public Function HasChanged(ByVal fileName As String) As Boolean
        Dim UMF As String = My.Settings.ReplayDefaultUMF.ToString & myAspect.ModificationTime

        Dim cfileNameR As String = String.Concat(ReputationRecipes, My.Settings.ReplayFileName, fileName)
        Dim cfileNameS As String = String.Concat(ReputationStream, My.Settings.ReplayFileName, fileName.Replace(".xaml", ".png"))

        If Not File.Exists(cfileNameR) Then
            Return True
        Else
            'Needs to check if the UMF is the same as before
            If Not File.Exists(cfileNameS) OrElse New FileInfo(cfileNameS).Length <= 0 Then
                Return True
            Else
                Dim stContent As String = Decrypt(cfileNameR, sCryptoPasswd)
                If stContent.Length > 44 Then
                    Dim cfileNameS_UMF As String = stContent.Substring(44, UMF.Length)
                    If cfileNameS_UMF = UMF Then
                        File.Move(cfileNameR, cfileNameR.Replace(String.Concat(ReputationRecipes, My.Settings.ReplayFileName), ReputationRecipes))
                        File.Move(cfileNameS, cfileNameS.Replace(String.Concat(ReputationStream, My.Settings.ReplayFileName), ReputationStream))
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


    Public Sub GetGraphic(ByVal myObject As Afw.Interop.ABBObjectAutomationInterfaces.ABBObject, ByVal myAspect As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect, ByVal objectManager As ABB.xA.Core.AspectObjects.IDisposableObjectManager, Code As String)

        Dim convFileName As String = ""
        Dim strFileName As String

        Try

            Me.myObject = myObject
            Me.myAspect = myAspect
            strCode = Code

            strFileName = String.Concat(myObject.Name(), My.Resources.PathSeperator, myAspect.Name(), My.Resources.PathSeperator, myObject.id().ToString(), My.Resources.PathSeperator, myAspect.id().ToString(), ".xaml")
            convFileName = strFileName.Replace(My.Resources.SpecialCrF, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCrT, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialBSL, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialSSL, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCLN, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialDOT, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR & My.Resources.SpecialWTR, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialSSPC, My.Resources.PathSeperator) ' Fix possible characters that may lead to error

            Dim ObjName As String
            Dim AspName As String

            ObjName = myObject.Name()
            AspName = myAspect.Name()


            If Not HasChanged(convFileName) Then
                isDone = True
                Exit Sub
            End If

            ABBAspectRefTFS = Nothing
            ABBAspectRefTFS = New AspectRef(myAspect.Object.id, myAspect.id)

            viewAspectCombination = Nothing
            SnapshotCanvas.Children.Clear()
            Try

                viewAspectCombination = objectManager.AspectObjectsOperations.GetAspect(ABBAspectRefTFS.ObjectId, ABBAspectRefTFS.AspectId)

            Catch ex As Exception

                My.Application.Log.WriteEntry(convFileName, TraceEventType.Warning)


                isDone = True
                Exit Sub
            End Try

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
                systemAccessAdapter = New SystemAccessAdapter(objectManager.Context, viewAspectCombination.Id, ABB.xA.ProcessGraphics.Adapter.Implementation.OperationalMode.Runtime, Nothing)
            Catch ex As Exception
                My.Application.Log.WriteEntry(convFileName, TraceEventType.Warning)
                My.Application.Log.WriteException(ex)
                isDone = True
                Return
            End Try


            Dim query As String = ""
            Dim scode As String
            Dim r As Integer
            Dim p As Integer

            Try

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


                SFPrecision = 10 'Sets a typical distance that will be covered by each snapshot.

                If dcElement.Width * SFPrecision < MinimumAssystWidth Then
                    SFPrecision = MinimumAssystWidth / dcElement.Width
                End If

                If (dcElement.Width * SFPrecision > lWidth) Then
                    SFPrecision = lWidth / dcElement.Width 'Makes sure that our snapshot is not bigger than the user screen. We can see graphics that are wider than the screen.
                End If

                If (dcElement.Height * SFPrecision > lHeight - 200) Then
                    SFPrecision = (lHeight - 200) / dcElement.Height 'Makes sure that our snapshot is not longer than the user screen. 200 is to account for the windows bars
                End If

                SnapshotCanvas.Width = dcElement.Width * SFPrecision + 360
                SnapshotCanvas.Height = dcElement.Height * SFPrecision + 70

                canvas1Width = dcElement.Width * SFPrecision
                canvas1Height = dcElement.Height * SFPrecision

                Height = dcElement.Height * SFPrecision
                Width = dcElement.Width * SFPrecision

                Zoom = PrecisionWidth / SFPrecision
                SFPrecision = SFPrecision * Zoom

                sBegin = 0.0
                sEnd = 44.0

                r = 0

                scode = (My.Settings.ReplayDefaultUMF.ToString + myAspect.ModificationTime.ToString) + Environment.NewLine
                scode += (String.Concat(My.Resources.ReplayDefaultAspect, myObject.Name()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultObject, myAspect.Name()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultSnapshot, myObject.id().ToString()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultUID, myAspect.id().ToString()) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultViewAspect, myAspect.AspectCategory.Name) + Environment.NewLine)
                scode += (String.Concat(My.Resources.ReplayDefaultScedit, dcElement.GetCustomViewSelection().GetPresentation(False, False, False, False) + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultPresMode, dcElement.PresentationMode.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultObjAware, dcElement.ObjectAware.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultWidth, dcElement.Width.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultHeight, dcElement.Height.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultStep, SFPrecision.ToString + Environment.NewLine))
                scode += (String.Concat(My.Resources.ReplayDefaultSFactor, Environment.NewLine))

                scode += (String.Concat(My.Resources.ReplayDefaultViewAsp, (96.0).ToString() + Environment.NewLine))

                scode += (String.Concat(My.Resources.ReplayDefaultHasVAIC, Environment.NewLine))


                query = scode + Environment.NewLine

                p = 0
                If (dcElement.ExpressionVariables.Count > 0) Then
                    query += Environment.NewLine
                    While (p < dcElement.ExpressionVariables.Count)
                        query = String.Concat(query, My.Resources.ReplayDefaultExpressionVariable, dcElement.ExpressionVariables.Item(p).Name, My.Resources.ReplayDefaultEVariable, dcElement.ExpressionVariables.Item(p).Expression.GetPresentation(True, False, True, False), Environment.NewLine)
                        p = p + 1
                    End While
                End If

                For m As Integer = 0 To dcElement.NumberOfViews - 1
                    dcElement.CurrentView = m

                    query += Environment.NewLine
                    query = String.Concat(query, My.Resources.ReplayDefaultView, dcElement.CurrentView.ToString, Environment.NewLine)

                    p = 0
                    ' The p runs through objects inside the Dynamic Element
                    While p < dcElement.GraphicItems.Count

                        Dim i As Integer = 0
                        Dim first As Boolean = False
                        Do While i < CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Properties.Count ' The i runs the properties inside each object

                            scode = CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Properties.Item(i).Name()

                            If Not first Then
                                query += Environment.NewLine
                                first = True
                                query = String.Concat(query, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Name(), My.Resources.ReplayDefaultType, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).TypeName(), Environment.NewLine)
                            End If
                            Try
                                query = String.Concat(query, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Name(), My.Resources.ReplayDefaultProp, scode, My.Resources.ReplayDefaultEVariable, CType(dcElement.GraphicItems(p), DynamicPropertiesItem).Properties.Item(i).Value.GetPresentation(True, False, True, False), Environment.NewLine)
                            Catch ex As Exception
                            End Try
                            i = i + 1
                        Loop
                        p = p + 1
                    End While
                Next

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
                    If myAspect.AspectCategory.Name = "Engineering" Or Code = "FER3" Or Code = "FRE3" Then
                        spec.GetGraphicsViewerControl(systemAccessAdapter, graphicsViewerControl, EntityGuid, AddressOf DisplayMessage)
                    Else
                        spec.GetGraphicsViewerControl(systemAccessAdapter, graphicsViewerControl, elementInstanceReference, AddressOf DisplayMessage)
                    End If

                    spec = Nothing
                End If

                If graphicsViewerControl IsNot Nothing Then

                    If XpsPages = String.Empty Then
                        'no has errors con instanciate graphic in scada view
                        graphicsViewerControl.ActionTopOfTabs()

                        graphicsViewerControl.SetHost(Me)
                        graphicsViewerControl.Margin = New Thickness(3)

                        graphicsViewerControl.Resize(New System.Windows.Size(Width, Height)) ' I might have to check the dcElement, if the Aspect is even there
                        graphicsViewerControl.MaxWidth = canvas1Width
                        graphicsViewerControl.MaxHeight = canvas1Height
                        graphicsViewerControl.Background = Brushes.LightGray

                        Dim localValues As IEnumerator = graphicsViewerControl.GetLocalValueEnumerator()
                        Do While localValues.MoveNext()
                            Dim entry As Object = localValues.Current

                        Loop

                        SnapshotCanvas.Children.Clear()
                        Dim pos As Integer = SnapshotCanvas.Children.Add(graphicsViewerControl)
                        Canvas.SetLeft(graphicsViewerControl, 3)
                        Canvas.SetTop(graphicsViewerControl, 25)

                        If canvas1Width > 425 Then
                            Dim label1 As New System.Windows.Controls.Label
                            label1.Background = Brushes.Transparent
                            label1.Padding = New Thickness(0)
                            label1.FontSize = 22
                            label1.Height = 36
                            label1.Foreground = Brushes.Blue
                            label1.Content = My.Resources.Wrightings + LogOnUser
                            Canvas.SetLeft(label1, 3.0)
                            Canvas.SetTop(label1, canvas1Height)

                            pos = SnapshotCanvas.Children.Add(label1)
                        End If

                        canvas1Height += 92
                        canvas1Width += 10

                        StartCaptureTimer()


                    Else
                        'has issues with this dco do not generate report
                        isDone = True
                    End If

                End If

                convFileName = String.Concat(ReputationRecipes, convFileName)
                Dim text As String

                Using logWriter As New StreamWriter(convFileName, False)
                    text = New StringCipher(sCryptoPasswd).Encrypt(query)
                    logWriter.WriteLine(text)
                End Using

            Catch y As Exception
                My.Application.Log.WriteEntry(convFileName, TraceEventType.Error)
                My.Application.Log.WriteException(y)
                isDone = True
                Exit Sub
            End Try

        Catch x As Exception
            My.Application.Log.WriteEntry(My.Resources.Security, TraceEventType.Error)
            My.Application.Log.WriteException(x)
            My.Application.Log.WriteEntry(convFileName, TraceEventType.Error)
            isDone = True
            Exit Sub
        End Try

    End Sub

    Public Function Decrypt(ByVal f As String, ByVal password As String) As String

        Dim logFile As New StreamReader(f)
        Dim content As String = logFile.ReadToEnd()

        logFile.Close()
        logFile.Dispose()
        Dim sLine As String
        Dim crypt As New StringCipher(password)
        Try
            sLine = crypt.Decrypt(content)

        Catch ex As CryptographicException
            sLine = My.Resources.NowHexConv

        End Try
        Return sLine
    End Function

    Private Sub CaptureCanvas(ByVal panel As Panel)
        Dim uriSource As String = My.Resources.packUriPrefix

        Dim uriSource2 As New Uri(uriSource)

        Try
            Dim imagToSnap As Visual
            Using ms As New MemoryStream()
                Dim inStream As Package = Package.Open(ms, FileMode.Create, FileAccess.ReadWrite)
                PackageStore.AddPackage(uriSource2, inStream)
                Using xpsDoc As New XpsDocument(inStream, CompressionOption.Normal, uriSource)

                    Dim context As AfwDynamicGraphics.Context = CType(panel.Children(0), AfwDynamicGraphics.GraphicsViewerControl).Context
                    imagToSnap = CreateXpsDocument(xpsDoc, panel)
                    myBitmapImage = RenderBitmapSource(imagToSnap, canvas1Width, canvas1Height)

                End Using
                ms.Dispose()
                ms.Close()
            End Using
        Catch putMyException0 As Exception
            My.Application.Log.WriteEntry(My.Resources.RepError, TraceEventType.Error)
            My.Application.Log.WriteException(putMyException0)
            myBitmapImage = Nothing
            Return
        Finally
            Try
                If PackageStore.GetPackage(uriSource2) IsNot Nothing Then
                    PackageStore.RemovePackage(uriSource2)
                End If
            Catch ext0 As Exception
                My.Application.Log.WriteEntry(My.Resources.RepError, TraceEventType.Error)
                My.Application.Log.WriteException(ext0)
                My.Application.Log.WriteEntry(My.Resources.RepError + ext0.StackTrace, TraceEventType.Error)
            End Try
        End Try

    End Sub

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
                    viewbox.Measure(New System.Windows.Size((bmWidth), (bmHeight)))
                    viewbox.Arrange(New Rect(sBegin, sEnd, bmWidth, bmHeight))
                    viewbox.UpdateLayout()
                    rtb.Render(viewbox)


                End If
            End If

            Return rtb

        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function

    Public Function DewHost() As Window Implements AfwDynamicGraphics.IViewPanelHost.DewHost
        Return Window.GetWindow(Me)
    End Function

    Public Sub OnZoomFactorChanged(zoomFactor As Single) Implements AfwDynamicGraphics.IViewPanelHost.OnZoomFactorChanged

    End Sub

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


    Private Sub imageCaptureTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            MediaTimer.Stop()
            MediaTimer.IsEnabled = False
            RemoveHandler MediaTimer.Tick, AddressOf imageCaptureTimer_Tick

            Dim n As Integer = 0
            Do While (graphicsViewerControl.IsLoaded = False Or ModelMode = True) AndAlso n < ConfigValueInterval ' Must wait until the control is fully loaded
                ' The dispatcher keeps running during the wait, so that the control can load.
                Dim frame As New DispatcherFrame()
                Dim wait As New DispatcherTimer(TimeSpan.FromMilliseconds(ConfigValueTimer), DispatcherPriority.Background, Sub(s, a) frame.Continue = False, Dispatcher)
                Dispatcher.PushFrame(frame)
                wait.Stop()
                n = n + 1
            Loop

            CaptureCanvas(SnapshotCanvas)

            Dim encoder As New PngBitmapEncoder

            Dim convFileName As String = String.Concat(myObject.Name(), My.Resources.PathSeperator, myAspect.Name(), My.Resources.PathSeperator, myObject.id().ToString(), My.Resources.PathSeperator, myAspect.id().ToString(), ".png")
            convFileName = convFileName.Replace(My.Resources.SpecialCrF, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCrT, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialBSL, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialSSL, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialCLN, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialDOT, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR, My.Resources.PathSeperator) ' Fix possible characters that may lead to error
            convFileName = convFileName.Replace(My.Resources.SpecialWTR & My.Resources.SpecialWTR, My.Resources.PathSeperator) ' Fix pproblems on UTF8
            convFileName = convFileName.Replace(My.Resources.SpecialSSPC, My.Resources.PathSeperator) ' Fix problems on UTF8

            convFileName = String.Concat(ReputationStream, convFileName)
            Using stream As New FileStream(convFileName, FileMode.Create)
                encoder.Frames.Add(BitmapFrame.Create(myBitmapImage))
                encoder.Save(stream)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteEntry(My.Resources.Streaming, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
            My.Application.Log.WriteEntry(My.Resources.Streaming + ex.StackTrace, TraceEventType.Error)
        End Try
        isDone = True

    End Sub

    Private Sub StartCaptureTimer()
        Try
            If (Not MediaTimer Is Nothing) Then

                MediaTimer.IsEnabled = False
                MediaTimer.Stop()
                MediaTimer = Nothing

            End If
            MediaTimer = New DispatcherTimer()
            AddHandler MediaTimer.Tick, AddressOf imageCaptureTimer_Tick
            MediaTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
            MediaTimer.Start()

        Catch ex As Exception
            My.Application.Log.WriteEntry(My.Resources.Timer, TraceEventType.Error)
            My.Application.Log.WriteException(ex)
            My.Application.Log.WriteEntry(My.Resources.Timer + ex.StackTrace, TraceEventType.Error)
        End Try
    End Sub


    Private Sub DisplayMessage(messageType As AfwDynamicGraphics.DisplayMessageType, componentName As String, aspectName As String, showIcon As Boolean, overwriteEntry As Boolean)
    End Sub


    Private Function CreateXpsDocument(ByVal doc As XpsDocument, ByVal myElements As System.Windows.UIElement) As System.Windows.Media.Visual
        Try
            Dim childrenCount As Integer = SnapshotCanvas.Children.Count
            Dim writer As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(doc)
            writer.Write(myElements)

            Return doc.GetFixedDocumentSequence().DocumentPaginator.GetPage(0).Visual

        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function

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
