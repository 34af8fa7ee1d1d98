Imports System.Runtime.InteropServices
Imports Agilent.RALVITRA.Ag86038x.Engine
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects


''' <summary>
''' Groups the two monitor settings objects; both are created with this instance.
''' </summary>
Public Class ODAUtility

	Public PowerMonitor As New ODAPowerMonitor
	Public DriftMonitor As New ODADriftMonitor

End Class

''' <summary>
''' Holds only an enabled flag and a port choice; nothing in this class acts on them.
''' </summary>
Public Class ODAPowerMonitor

	''' <summary>
	''' Although its members match ODADriftMonitor.ePort, this is a separate type, so a value from
	''' one needs a conversion to be used with the other; a new instance starts at Port1.
	''' </summary>
	Enum ePort
		Port1
		Port2
		PortBoth
	End Enum

	Dim mvarEnabled As Boolean
	Dim mvarMonitorPort As ePort
	Property MonitorPort() As ePort
		Get
			Return mvarMonitorPort
		End Get
		Set(ByVal value As ePort)
			mvarMonitorPort = value
		End Set
	End Property
	Property Enabled() As Boolean
		Get
			Return mvarEnabled
		End Get
		Set(ByVal value As Boolean)
			mvarEnabled = value
		End Set
	End Property
End Class

Public Class ODADriftMonitor
	Enum ePort
		Port1
		Port2
		PortBoth
	End Enum

	Dim mvarEnabled As Boolean
	Dim mvarMonitorPort As ePort
	Property MonitorPort() As ePort
		Get
			Return mvarMonitorPort
		End Get
		Set(ByVal value As ePort)
			mvarMonitorPort = value
		End Set
	End Property
	Property Enabled() As Boolean
		Get
			Return mvarEnabled
		End Get
		Set(ByVal value As Boolean)
			mvarEnabled = value
		End Set
	End Property
End Class

''' <summary>
''' Forwards binary save and recall to one ODASerialFileIO, and CSV and status-log export to one
''' ODAExportToFile, so settings stored on the exporter carry over between calls.
''' </summary>
<Serializable()> Public Class ODASystem
	Dim oExport As ODAExportToFile
	Dim oFileIO As New ODASerialFileIO
	Dim mvarNamePrinter As String

	Public Property NamePrinter() As String
		Get
			Return mvarNamePrinter
		End Get
		Set(ByVal Value As String)

			mvarNamePrinter = Value

		End Set
	End Property


	Public ReadOnly Property ODAExport() As ODAExportToFile
		Get
			Return oExport
		End Get
	End Property

	''' <summary>
	''' Lowercases the path, then asks WMI for the free space on the drive named by the path root's
	''' first character; any failure, including the WMI query, is rethrown as ApplicationException.
	''' </summary>
	Shared Function CheckForFreeSpace(ByVal FilePath As String, ByVal SpaceRequired As Long) As Boolean
		Try
			Dim dFactor As Double
			FilePath = FilePath.ToLower
			' This test is on substrings, so any lowercased path containing both "c:\" and
			' "laststate.oda" skips the disk query and passes.
			If FilePath.IndexOf("laststate.oda") > -1 AndAlso FilePath.IndexOf("c:\") > -1 Then
				Return True
			End If

			If System.IO.File.Exists(FilePath) Then
				Dim oFileInfo As New System.IO.FileInfo(FilePath)
				' An existing file of that name will be overwritten, so its length is credited
				' back; for example 1000 bytes needed with a 400-byte file present leaves 600.
				SpaceRequired = SpaceRequired - oFileInfo.Length
			End If
			dFactor = 1.2
			Dim DriveLetter As Char = CChar(System.IO.Path.GetPathRoot(FilePath))

			Dim currentDiskSpace As New System.Management.ManagementObject("Win32_LogicalDisk.DeviceID=""" + DriveLetter + ":" + """")
			Dim iFreeSpace As ULong = currentDiskSpace.Properties("FreeSpace").Value
			Dim iSize As ULong = currentDiskSpace.Properties("Size").Value
			' The request is padded by 20 percent, so the 600 bytes above need more than 720 bytes
			' free; a negative remainder always passes.
			If CDbl(SpaceRequired) * dFactor > iFreeSpace Then
				Console.WriteLine("Insufficient space" & " - Disk:" & currentDiskSpace.Properties("VolumeName").Value & _
								  " Size: " & iSize.ToString & " Free: " & iFreeSpace.ToString & " Requested: " & SpaceRequired.ToString & " x 1.2 for size on disk growth")
				Return False
			Else
				Console.WriteLine("Sufficient space" & " - Disk:" & currentDiskSpace.Properties("VolumeName").Value & _
								  " Size: " & iSize.ToString & " Free: " & iFreeSpace.ToString & " Requested: " & SpaceRequired.ToString & " x 1.2 for size on disk growth")
				Return True
			End If
		Catch ex As Exception
			Throw New ApplicationException("Failed to verify that enough disk space was available", ex)
		End Try
	End Function

	Public Sub RecallBinary(ByRef NameFile As String, Optional ByVal bPreserveNormalization As Boolean = False)
		oFileIO.RecallBinaryMeas(NameFile, bPreserveNormalization)
	End Sub

	''' <summary>
	''' NameFile is passed ByRef through to SaveBinaryMeas, so a generated file name comes back to
	''' this caller.
	''' </summary>
	Public Sub SaveBinary(ByRef NameFile As String, ByVal bIsNormState As Boolean)
		oFileIO.SaveBinaryMeas(NameFile)
	End Sub

	Public Sub ExportCSV(ByRef NameFile As String, ByVal bIncludeState As Boolean, ByVal bIncludeRawData As Boolean, ByVal bIncludeEnvironmentalData As Boolean, ByVal bContinuousCollection As Boolean, ByVal iCollectionFrequency As Integer)
		' Every setting and the name are stored on the shared exporter even in continuous mode,
		' where the parameterless ExportCSV and later exports reuse them.
		oExport.DoTraceWithState = bIncludeState
		oExport.DoTraceWithRawData = bIncludeRawData
		oExport.DoTraceWithEnvironmentalData = bIncludeEnvironmentalData
		oExport.CollectAfterMeasurement = bContinuousCollection
		oExport.CollectionFrequency = iCollectionFrequency
		oExport.NameFile = NameFile
		'if it is not continuous collection then do the one-time trace export
		If Not bContinuousCollection Then
			oExport.ExportToFile(NameFile)
		End If
	End Sub

	'This overload is for use by the scripting language
	'It is only called for non-background measurement.
	'With background measurement the continuing dumping of data to 
	'file is handled automatically in the measurement complete event
	'at the termination of a non-background measurement script.
	'Calling this within a script with background enables would result
	'In two different data files being written at the same time. 
	Public Sub ExportCSV()
		' Nothing is written unless an earlier call enabled continuous collection, and then the
		' file name stored by that call is used.
		If oExport.CollectAfterMeasurement Then
			oExport.ExportToFile(oExport.NameFile)
		End If
	End Sub

	Public Sub ExportStatusLog(ByVal NameFile As String, ByVal SWVersion As String)
		oExport.ExportStatusLogToFile(NameFile, SWVersion)
	End Sub



	Public Sub New()
		' The exporter is made here while oFileIO comes from its field initializer; ODAExport
		' returns this same instance that ExportCSV configures.
		oExport = New ODAExportToFile
	End Sub
End Class
