Option Strict Off
Option Explicit On

Imports LongCanMsgLib
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports CANInterfaceLib
Imports RavenVBJ1939Stack
Imports System.Security.Permissions
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports member
Imports GraphingClass
Imports System.Threading.Thread

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Instance fields, not constants, despite the upper-case names. Each MainForm has its own
    ''' copy, and each one stays Nothing until it is assigned.
    ''' </summary>
    Public SCRIPT_FILE_VERSION As String
    Public SPECIALS_FILE_VERSION As String
    Public J1939INFO_FILE_VERSION As String

    ''' <summary>
    ''' Other variables/objects
    ''' </summary>
    ''' <remarks></remarks>
    Dim WithEvents CANHardware As CANInterfaceClass
    ''' <summary>
    ''' Variable for GUI handler for STXUDPClient object
    ''' </summary>
    ''' <remarks></remarks>
    Dim WithEvents udpPassThroughClient As UDPClientParseClass

    ''' <summary>
    ''' A Const is fixed at build time and private to this class, so changing this absolute path
    ''' needs a rebuild.
    ''' </summary>
    Const defaultSettingsDirectoryBase As String = "C:\JohnAlyzer User Data"
    Dim defaultSettingsDirectory As String

    ''' <summary>
    ''' There is one configuration per window, so each window's location and size are kept apart
    ''' from the others.
    ''' </summary>
    Public mainFormWindowConfig As WindowConfiguration 'Struct variable for form location/size
    Public rxMsgsWindowConfig As WindowConfiguration 'Struct variable for form location/size
    Public parsingMsgsWindowConfig As WindowConfiguration 'Struct variable for form location/size
    Public ecuInfoMsgsWindowConfig As WindowConfiguration 'Struct variable for form location/size

    ''' <summary>
    ''' Nothing until assigned. Code reading it must handle a Nothing array as well as a
    ''' zero-length one.
    ''' </summary>
    Public memAccessData() As Byte

    ''' <summary>
    ''' LongCANMsg Transmit Scripting variables
    ''' </summary>
    ''' <remarks></remarks>
    Dim txScriptMsgArray()() As LongCANMsg
    ''' <summary>
    ''' Read by script slot alongside txScriptMsgArray. The same index must mean the same script
    ''' in all five arrays, so a ReDim of one needs the same upper bound on the others.
    ''' </summary>
    Dim txScriptValid() As Boolean
    Dim txScriptName() As String
    Dim txScriptRunAsSequence() As Boolean
    Dim txScriptLoopBack() As Boolean

    ''' <summary>
    ''' Starts at 0, so slot 0 counts as selected before anything is assigned. rxScriptSelected
    ''' starts at 0 in the same way.
    ''' </summary>
    Dim txScriptSelected As Integer
    Dim toolTip1 As ToolTip

    Dim txSequenceIndex As Integer

    ''' <summary>
    ''' These are jagged arrays: each script slot holds its own String array, and an inner array
    ''' is Nothing until that slot is filled. The slot index is shared with rxScriptValid and
    ''' rxScriptName, so all four must be sized together.
    ''' </summary>
    Dim rxScriptFilterArray()() As String
    Dim rxScriptTriggerArray()() As String
    Dim rxScriptValid() As Boolean
    Dim rxScriptName() As String

    Dim rxScriptSelected As Integer

    Dim shortBusLoad As BusLoadStruct
    Dim longBusLoad As BusLoadStruct

    ''' <summary>
    ''' Mutex to prevent multiple bus load calculations at the same time
    ''' </summary>
    ''' <remarks></remarks>
    Public busLoadMutex As Mutex

    ''' <summary>
    ''' Mutex to prevent multiple sources from sending messages at the same time
    ''' </summary>
    ''' <remarks></remarks>
    Public txMutex As Mutex

    ''' <summary>
    ''' System.Threading.Mutex is owned by a thread. The thread that calls WaitOne must call
    ''' ReleaseMutex, and a release from any other thread throws ApplicationException. If the
    ''' owning thread exits without releasing, the next waiter gets AbandonedMutexException. The
    ''' same rules hold for busLoadMutex and txMutex.
    ''' </summary>
    Public writeFileMutex As Mutex

    ''' <summary>
    ''' Tick count for how often to update up to 32 ECU status (3/sec)
    ''' </summary>
    ''' <remarks></remarks>
    Dim updateECUStatusTmr As Timers.Timer

    ''' <summary>
    ''' Variable holding the hardware channel for the GUI. This value defines which object is used as well as screen text in headers
    ''' </summary>
    ''' <remarks></remarks>
    Dim selectedChannel As Integer

    ''' <summary>
    ''' Variable holding the filename to download to the hardware
    ''' </summary>
    ''' <remarks></remarks>
    Dim gHexFileName As String

    ''' <summary>
    ''' Tick count for how often to update display
    ''' </summary>
    ''' <remarks></remarks>
    Dim numOfProcesses As Integer
    Dim timeTick As Integer

    ''' <summary>
    ''' Thread for the DisplayUpdateMessage routine
    ''' </summary>
    ''' <remarks></remarks>
    Dim rxDisplayThread As Thread
    ''' <summary>
    ''' Neither this thread nor rxDisplayThread may touch Windows Forms controls directly.
    ''' Control access from them has to go through Invoke or BeginInvoke onto the UI thread.
    ''' </summary>
    Dim playbackThread As Thread

    ''' <summary>
    ''' Index for parsing of specific CAN message
    ''' </summary>
    ''' <remarks></remarks>
    Dim parseDisplayIndex As Integer

    ''' <summary>
    ''' File name to load from (including path)
    ''' </summary>
    ''' <remarks></remarks>
    Dim CANDBFileName As String

    Dim txScriptFileName As String
    Dim rxScriptFileName As String

    ''' <summary>
    ''' Integer defaults to 0 and SortOrder defaults to None. Until assigned, each list view
    ''' therefore reads as unsorted on its first column. This applies to all four column and
    ''' order pairs.
    ''' </summary>
    Dim CanMsgListViewSortColumn As Integer                       ' The current sort column
    Dim CanMsgListViewSortOrder As System.Windows.Forms.SortOrder ' The current order of sort (none, ascending or descending)

    Dim ECUInfoListViewSortColumn As Integer                       ' The current sort column
    Dim ECUInfoListViewSortOrder As System.Windows.Forms.SortOrder ' The current order of sort (none, ascending or descending)

    Dim ParsingListViewSortColumn As Integer                       ' The current sort column
    Dim ParsingListViewSortOrder As System.Windows.Forms.SortOrder ' The current order of sort (none, ascending or descending)

    Dim BusUsageListViewSortColumn As Integer                       ' The current sort column
    Dim BusUsageListViewSortOrder As System.Windows.Forms.SortOrder ' The current order of sort (none, ascending or descending)

    ''' <summary>
    ''' This is a Long, but List(Of T) holds at most Integer.MaxValue items. A limit above
    ''' 2,147,483,647 can never be reached by rxMsgList.
    ''' </summary>
    Dim lMaxNumberOfRxMsgs As Long

    ''' <summary>
    ''' Both start False, so playback is inactive and not auto-playing until they are set.
    ''' </summary>
    Dim filePlaybackActive As Boolean
    Dim fPlaybackAutoPlay As Boolean

    ''' <summary>
    ''' fPlaybackMsgIndex is only valid from 0 to Count - 1 of this list. An empty list or a
    ''' list that is Nothing has no valid index.
    ''' </summary>
    Dim fPlaybackMsgList As List(Of LongCANMsg)
    Dim fPlaybackMsgIndex As Integer

    ''' <summary>
    ''' StreamWriter buffers output and is not thread-safe. Lines can stay in memory until Flush
    ''' or Close is called. Writes from more than one thread must be serialized by the caller.
    ''' </summary>
    Dim f1Writer As StreamWriter

    Dim filt_combos As List(Of ComboBox)


    '    *****  Rx Message display buffer support variables (Part xx) *****
    Dim rxListPaused As Boolean
    ''' <summary>
    ''' List(Of T) is not thread-safe. If messages are added from a receive thread while the UI
    ''' reads or clears the list, both sides must hold the same lock. The BlockingCollection
    ''' fields below do not need one.
    ''' </summary>
    Dim rxMsgList As List(Of LongCANMsg)
    Dim rxListBufferIndex As Integer


    '    *****  Rx Message Loop Back and Logging variables (Part xx) *****
    Dim loggingActive As Boolean

    Public mSourceAddress() As sourceAddressMessageStruct
    Public mTotalCount As Long

    ''' <summary>
    ''' This is a class field, not a local. Every method here that uses i without declaring its
    ''' own shares this one value, so a loop over i in one method can change it while another
    ''' method is using it.
    ''' </summary>
    Dim i As Integer
    'Changing to use hashtable to speed up process of parsing messages
    Dim addressTable As Hashtable
    ''' <summary>
    ''' Hashtable allows many concurrent readers with one writer. More than one writer at a time
    ''' needs outside locking. This applies to addressTable and to this mirror.
    ''' </summary>
    Dim addressTableMirror As Hashtable
    Dim lockAddressTableMirror As Boolean

    '' Task 6988: Adding variables to support Load Hex over CAN
    '' Declare global variable my_HexFile.  This will be a global List object that will contain the entire Hex file in entries for each line.
    Dim my_HexFile As List(Of String)

    ''' <summary>
    ''' BlockingCollection defaults to a FIFO ConcurrentQueue, and Take blocks until an item
    ''' arrives. After CompleteAdding, Add always throws InvalidOperationException, and so does
    ''' Take once the collection is empty. A completed collection cannot be reopened; a new one
    ''' has to be created. This applies to txMsgCollection too.
    ''' </summary>
    Dim displayMsgs As BlockingCollection(Of LongCANMsg)
    Dim txMsgCollection As BlockingCollection(Of LongCANMsg)
    Dim txMsgObj As TxMsgClass
    Dim canErrorCount As Integer

    Dim diagnosticLogDirectory As String

    ''' <summary>
    ''' Protected, so any class that inherits MainForm can read and change it.
    ''' </summary>
    Protected m_dwMsgCount As Integer
    Friend WithEvents StatusBarPanelPID As ToolStripStatusLabel
    Friend WithEvents StatusStripProgBar1 As ToolStripProgressBar
    Friend WithEvents Label1 As Label
    Friend WithEvents txtProgramDestAddress As TextBox
    Friend WithEvents rtpContextMenu As ContextMenuStrip
    Friend WithEvents SelectPlotToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents cmNewPlot As ToolStripMenuItem
    Friend WithEvents SetPlotColorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BlueToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RedToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GreenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CyanToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents YellowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BlackToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents lbProgStatus As ListBox
    Friend WithEvents cbEchoTXMsgs As CheckBox
    Friend WithEvents cmRxMsgs As ContextMenuStrip
    Friend WithEvents CopyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents txtPlaybackFileName As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents gbTracePlayback As GroupBox
    Friend WithEvents lblRxScript3 As Label
    Friend WithEvents lblRxScript4 As Label
    Friend WithEvents lblRxScript2 As Label
    Friend WithEvents lblRxScript1 As Label
    Friend WithEvents btnSaveRxScript As Button
    Friend WithEvents gbPGNRequest As GroupBox
    Friend WithEvents txtPGNReqSrcAddr As TextBox
    Friend WithEvents txtPGNReqDestAddr As TextBox
    Friend WithEvents txtPGNReq As TextBox
    Friend WithEvents btnPGNReq As Button
    Friend WithEvents SaveInVectorFormatToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents btnMemAccess As Button
    Friend WithEvents btnMaxBusLoadShortTime As Button
    Friend WithEvents btnMaxBusLoadLongTime As Button
    Friend WithEvents pbBusLoadShortTime As ProgressBar
    Friend WithEvents pbBusLoadLongTime As ProgressBar
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Button12 As Button
    Friend WithEvents Button11 As Button
    Friend WithEvents Button9 As Button
    Friend WithEvents Button8 As Button
    Friend WithEvents Button7 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents grpbx_CalibData As GroupBox
    Friend WithEvents lbl_SelectCloneSource As Label
    Friend WithEvents radbut_ProvideFiles As RadioButton
    Friend WithEvents radbut_UserRootDir As RadioButton
    Friend WithEvents radbut_SVNSoftwarRelease As RadioButton
    Friend WithEvents lbl_SoftwareReleases As Label
    Friend WithEvents cmbx_SoftwareReleases As ComboBox
    Friend WithEvents cmbo_CalibrationBlocks As ComboBox
    Friend WithEvents cmbo_CalOp As ComboBox
    Dim ticks As Integer
    Private components As System.ComponentModel.IContainer
    Dim FormList As List(Of Graphing.MovingLinePlotForm)
End Class
