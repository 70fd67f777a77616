Namespace PrinoTro
''' <summary>
''' The service's fixed settings: folders and files below the base folder, command line arguments, the
''' scan counters, the licence line markers, and the texts it shows and logs.
''' </summary>
Friend NotInheritable Class Config

    ' Base folder, and the folders below it. Each is joined to the base folder and ends with a separator,
    ' so that file names can follow it.
    Friend Const ServiceLocation As String = "C:\PrinoTro"
    Friend Const BaseFolderMissing As String = " was not found. Create it, or start with plantlocation=<folder>."
    Friend Const LicenseFolder As String = "\License\"
    Friend Const KeyFolder As String = "\Key\"
    Friend Const DataFolder As String = "\Data\"
    Friend Const HSnapshotFolder As String = "\Snapshot\"
    Friend Const DecryptFolder As String = "\Decrypt\"
    ' The previous run's files are moved into this subfolder of the data and snapshot folders.
    Friend Const ArchiveFolder As String = "Archive"
    Friend Const ArchivePath As String = ArchiveFolder & "\"
    Friend Const LicenseFileName As String = "License.lic"
    Friend Const KeyFileName As String = "License.key"

    ' Command line: each prefix is matched against the lower-cased argument, the value follows "=".
    Friend Const plantlocation As String = "plantlocation="
    Friend Const service As String = "service="
    Friend Const loginterval As String = "loginterval="
    ' Keys of the parsed command line.
    Friend Const BaseFolderKey As String = "plantlocation"
    Friend Const ServiceModeKey As String = "service"
    Friend Const PrecisionKey As String = "loginterval"
    ' Service modes, lower-cased: in AudReport a licensed start scans at once and the end closes the window.
    Friend Const AudReport As String = "audreport"
    Friend Const DefaultServiceMode As String = "manual"
    ' The interval argument sets the snapshot precision, in pixels per unit of the graphic's width.
    Friend Const DefaultPrecision As Integer = 10
    Friend Const MinimumPrecision As Integer = 1
    Friend Const MaximumPrecision As Integer = 20

    ' Libraries of the plant control system that are not beside the program are loaded from
    ' %PBS_MULTIPLAN%\parts, the folder with VersionedFolder replaced by UnversionedFolder first.
    Friend Const xaml As String = "System.Xaml"
    Friend Const PlantFolderVariable As String = "PBS_MULTIPLAN"
    Friend Const assemblyLocation As String = "\parts"
    Friend Const VersionedFolder As String = "Reports_4.3"
    Friend Const UnversionedFolder As String = "Reports"
    Friend Const appPartLocation As String = "\"
    Friend Const appPartExt As String = ".dll"

    ' Scan counters. A run starts each category's counter at IntervalStart, and each snapshot advances it
    ' by AspectSequence to the next aspect index (0 to Count - 1). A finished category is reset to
    ' AspectStart, which is not below AspectDisplayAtOnce, so it is not picked again in that run.
    Friend Const IntervalStart As Integer = -1
    Friend Const AspectStart As Integer = 0
    Friend Const AspectDisplayAtOnce As Integer = 0
    Friend Const AspectSequence As Integer = 1
    Friend Const IndexDisplayOffset As Integer = 1
    Friend Const MaxAspectCount As Integer = 0
    ' Milliseconds between two scan ticks.
    Friend Const IntervalScan As Integer = 1000
    ' Stopping at the end of a run, or with the Close button, closes the window only in AudReport mode.
    Friend Const IsContinued As Boolean = False

    ' Markers that end a licence line; these two include inherited aspects.
    Friend Const ARCHIVE_UP As String = "+"
    Friend Const UP As String = "^"

    ' Texts shown in the window.
    Friend Const AspectCategoryFill As Integer = 30
    Friend Const InstanceMarker As String = " : "
    Friend Const ServiceSeparator As String = " / "
    Friend Const ContainerDot As String = " - "
    Friend Const ServiceStart As String = "Start"
    Friend Const ServiceStop As String = "Stop"
    Friend Const PendingFinalRun As String = "Run complete."
    Friend Const ServiceError As String = "The service stopped on an error; see the log file."

    ' Texts written to the log.
    Friend Const ServiceGraphicError As String = "Service: error while preparing the run."
    Friend Const ServiceStartError As String = "Start: error while starting the service."
    Friend Const AspectScanException As String = "Scan: error while taking the next aspect."
    Friend Const FinalTickError As String = "Scan: the next tick could not be started."
    Friend Const AspectScanIncomplete As String = "Scan: the run stops here, incomplete."

End Class
End Namespace
