' Builds plain-text CSV exports of the instrument's measurement and normalization state, plus a
' separate status-log report, as lists of lines, then writes them to disk. ExportToFile either
' hands off to a companion environmental exporter or runs ExportToStandardFile. The standard path
' clears the shared aExportList and appends sections in a fixed order: record divider, measurement
' settings, length and port data, analysis-graph traces, and then the normalization sections when
' a normalization state exists. It then passes the list to WriteToFile, which buffers everything
' in memory so the byte count can be checked against free disk space before appending or
' overwriting. aExportList is reused by both export paths. mCollectSweepCtr is shared between
' ExportToStandardFile, WriteToFile and the CollectAfterMeasurement setter.
Option Explicit On

Imports System.IO

#Region " Class: ODAExportToFile  "

<Serializable()> _
Public Class ODAExportToFile
	''' <summary>
	''' Companion exporter used when DoTraceWithEnvironmentalData is set; the constructor gives it a
	''' back reference to this instance.
	''' </summary>
	Private mODAEnvironmentalExportToFile As ODAEnvironmentalExportToFile
	Private mNameFile As String
	''' <summary>
	''' When True, ExportToStandardFile ignores the caller's filename and builds a new timestamped
	''' one on every write.
	''' </summary>
	Private mGenerateTheFilename As Boolean
	Private mDoTraceWithState As Boolean
	Private mDoTraceWithRawData As Boolean
	Private mDoTraceWithEnvironmentalData As Boolean
	''' <summary>
	''' Selects append mode with sweep counting in ExportToStandardFile and WriteToFile; otherwise
	''' each export replaces the target file.
	''' </summary>
	Private mCollectAfterMeasurement As Boolean
	''' <summary>
	''' Number of counted sweeps per written record in collect mode; the constructor sets 1, so
	''' every sweep is written by default.
	''' </summary>
	Private mCollectionFrequency As Integer
	''' <summary>
	''' Sweeps counted since the last append; cleared by WriteToFile after it opens the file in
	''' append mode, and by the CollectAfterMeasurement setter.
	''' </summary>
	Private mCollectSweepCtr As Integer
	Private mDoImage As Boolean
	''' <summary>
	''' Single line buffer shared by both export methods; each one clears it before filling, so only
	''' one export's lines are held at a time.
	''' </summary>
	Private aExportList As ArrayList = New ArrayList
	''' <summary>
	''' Every row is joined with this separator, and most formatters strip one trailing copy before
	''' adding a row.
	''' </summary>
	Private Const COLUMN_DELIMETER As String = ","

	Public Property NameFile() As String
		Get
			Return mNameFile
		End Get
		Set(ByVal Value As String)
			mNameFile = Value
		End Set
	End Property

	Public Property CollectionFrequency() As Integer
		Get
			Return mCollectionFrequency
		End Get
		Set(ByVal Value As Integer)
			mCollectionFrequency = Value
		End Set
	End Property

	Public Property GenerateTheFilename() As Boolean
		Get
			Return mGenerateTheFilename
		End Get
		Set(ByVal Value As Boolean)
			mGenerateTheFilename = Value
		End Set
	End Property

	''' <summary>
	''' Declared without a type, so it is Object-typed; the setter converts with CBool, and the
	''' getter returns the stored Boolean.
	''' </summary>
	Public Property CollectAfterMeasurement()
		Get
			Return mCollectAfterMeasurement
		End Get
		Set(ByVal Value)
			mCollectAfterMeasurement = CBool(Value)
			' Any assignment, even of the same value, restarts sweep counting, so the next record
			' is written only after CollectionFrequency further sweeps.
			mCollectSweepCtr = 0
			If Value = True Then
			End If
		End Set
	End Property

	Public Property CollectSweepCtr() As Integer
		Get
			Return mCollectSweepCtr
		End Get
		Set(ByVal Value As Integer)
			mCollectSweepCtr = Value
		End Set
	End Property

	Public Property DoTraceWithState() As Boolean
		Get
			Return mDoTraceWithState
		End Get
		Set(ByVal Value As Boolean)
			mDoTraceWithState = Value
		End Set
	End Property

	Public Property DoTraceWithRawData() As Boolean
		Get
			Return mDoTraceWithRawData
		End Get
		Set(ByVal Value As Boolean)
			mDoTraceWithRawData = Value
		End Set
	End Property

	Public Property DoTraceWithEnvironmentalData() As Boolean
		Get
			Return mDoTraceWithEnvironmentalData
		End Get
		Set(ByVal Value As Boolean)
			mDoTraceWithEnvironmentalData = Value
		End Set
	End Property

	Public Property DoImage() As Boolean
		Get
			Return mDoImage
		End Get
		Set(ByVal Value As Boolean)
			mDoImage = Value
		End Set
	End Property

	''' <summary>
	''' Defaults: state and raw-data sections on, environmental export and collect mode off, a
	''' frequency of 1, and the caller's filename used as given.
	''' </summary>
	Public Sub New()
		mGenerateTheFilename = False
		mDoTraceWithState = True
		mDoTraceWithRawData = True
		mDoTraceWithEnvironmentalData = False
		mCollectAfterMeasurement = False
		mCollectSweepCtr = 0
		mCollectionFrequency = 1
		mDoImage = False
		' The environmental exporter is created here and linked back, so it exists for the
		' lifetime of this object whether or not it is used.
		mODAEnvironmentalExportToFile = New ODAEnvironmentalExportToFile
		mODAEnvironmentalExportToFile.ODAExportToFileObj = Me
	End Sub

	''' <summary>
	''' The name is the month abbreviation, day and year joined by underscores, then 24-hour time
	''' with seconds and an AM/PM designator, then .csv. Two calls within the same second return the
	''' same name.
	''' </summary>
	Public Function CreateExportFilename()
		Dim sName As String
		' Now is read twice, so the date and time parts can come from different instants if the
		' call straddles midnight.
		sName = Format(Now, "MMM_dd_yyyy") + Format(Now, "_HHmmsstt") + ".csv"
		Return sName
	End Function

	''' <summary>
	''' Adds a three-line banner and a collection-time line, so successive appended records stay
	''' visually separated in one file.
	''' </summary>
	Private Sub RecordDivider(ByVal timeOfCollection As String, ByRef aExportStateList As ArrayList)
		aExportStateList.Add("*******************************************************************************************************")
		aExportStateList.Add("********************************** Record Divider *****************************************************")
		aExportStateList.Add("*******************************************************************************************************")
		aExportStateList.Add("Time Of Collection: " & timeOfCollection)
	End Sub

	''' <summary>
	''' Writes the status log newest-first under a title block. WriteToFile is called with bReplace
	''' True, so the file is always recreated, even while collect mode is on.
	''' </summary>
	Public Sub ExportStatusLogToFile(ByVal sNameFile As String, ByVal sSWVersion As String)

		' Clear the list in preparation for a new batch of data.
		'
		aExportList.Clear()

		' The underline is built from the title's length so the two lines always match in width.
		Dim sTitle As String = "Agilent Optical Dispersion Analyzer Status Log"
		Dim sTitleUnderline As String = New String("="c, sTitle.Length)
		aExportList.Add(sTitle)
		aExportList.Add(sTitleUnderline)
		aExportList.Add("")

		' "G" is the general date/time pattern of the current culture.
		aExportList.Add("This status log was created: " & DateTime.Now.ToString("G"))
		aExportList.Add("ODA Software Version: " & sSWVersion)

		aExportList.Add("")
		aExportList.Add("NOTE: The most recent entries appear towards the top of this file.")
		aExportList.Add("")

		' List of characters to trim from detail strings
		'
		Dim removeChars As Char() = {Chr(10), Chr(13)}

		' Get a copy of the array of status entries. This way, if another thread comes along and
		' modifies the collection, we won't be crashing on a collection-changed exception.
		'
		Dim statusEntries() As Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon.StatusEntry = orefIS.StatusLogEntries
		Dim cStatusEntry As Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon.StatusEntry

		' Get a index counter variable for the loop
		'
		Dim lLengthEntries As Integer = statusEntries.Length
		Dim i As Integer

		' Enumerate each status entry, adding to the export list
		'
		For i = 1 To lLengthEntries

			' Indexing from the end reverses the order: with 3 entries, ENTRY 0001 is array
			' element 2 and ENTRY 0003 is element 0. The {0:D4} format zero-pads the index to four
			' digits.
			cStatusEntry = statusEntries(lLengthEntries - i)    'Get the status entry.

			' Print the entry index followed by a tab then the time and date of the entry.
			'
			aExportList.Add(String.Format("ENTRY {0:D4}: {1}", i, cStatusEntry.TimeStamp))

			' Print the message type
			'
			aExportList.Add(String.Format("TYPE: {0}", cStatusEntry.MessageType.ToString()))

			' Print the status summary (trimming new and carriage returns as they print later).
			'
			aExportList.Add(String.Format("SUMMARY: {0}", cStatusEntry.Summary.Trim(removeChars)))

			' Three layouts: an empty detail prints a placeholder, a single-line detail goes on
			' the DETAILS line, and a detail containing CR or LF is written verbatim on the lines
			' after a bare DETAILS: header.
			If cStatusEntry.Detail = "" Then
				aExportList.Add("DETAILS: (No Details)")

			ElseIf cStatusEntry.Detail.IndexOfAny(removeChars) < 0 Then
				aExportList.Add("DETAILS: " & cStatusEntry.Detail)

			Else
				aExportList.Add("DETAILS:")
				aExportList.Add(cStatusEntry.Detail)
			End If

			' Blank line between entries to set them off
			'
			aExportList.Add("")
		Next i

		' The third argument forces FileMode.Create and skips the collect-mode append path.
		WriteToFile(sNameFile, aExportList, True)

	End Sub

	''' <summary>
	''' sNameFile is ByRef and passed on ByRef, so a name generated further down is returned to the
	''' caller.
	''' </summary>
	Public Sub ExportToFile(Optional ByRef sNameFile As String = "")
		' Clear the list in preparation for a new batch of data.
		'
		System.Console.WriteLine("Thread Name = " & System.Threading.Thread.CurrentThread.Name)
		' Only one of the two exporters runs per call; the standard CSV is not written when
		' environmental tracing is on.
		If mDoTraceWithEnvironmentalData Then
			Me.mODAEnvironmentalExportToFile.ExportToFile(sNameFile)
		Else
			ExportToStandardFile(sNameFile)
		End If
	End Sub

	''' <summary>
	''' Everything is appended to aExportList in a fixed section order and written once at the end.
	''' Any failure, including the FileIO exceptions thrown by the formatters, is rethrown as an
	''' ApplicationException that keeps the original as its inner exception.
	''' </summary>
	Public Sub ExportToStandardFile(Optional ByRef sNameFile As String = "")
		Try
			' Cleared before the sweep check, so a call that returns early leaves the list empty
			' rather than holding stale lines.
			aExportList.Clear()
			' Every call counts a sweep, but a file is written only when the counter reaches
			' CollectionFrequency. With a frequency of 3, sweeps 3, 6 and 9 are
			' written, because WriteToFile resets the counter to 0 after each append. The list
			' has already been cleared when this returns.
			If (mCollectAfterMeasurement) Then
				mCollectSweepCtr = mCollectSweepCtr + 1
				If (mCollectSweepCtr < mCollectionFrequency) Then
					Return
				End If
			End If
			' Gives a long date form such as the weekday name, month abbreviation, day and year,
			' followed by 12-hour time with AM/PM, used only in the divider text.
			Dim sTime As String = Format(Now, "dddd MMM d yyyy") & Format(Now, " hh:mm:ss tt")
			RecordDivider(sTime, aExportList)

			If (mDoTraceWithState) Then
				' The overload is chosen by type: MeasState picks the MeasurementState version,
				' and NormState further down picks the NormalizationState version.
				FormatStateCSV(orefIS.MeasState, aExportList)
			End If

			If (mDoTraceWithRawData) Then

				' Get the X-axis start and step sizes
				'
				Dim dStart As Double = orefIS.MeasState.MeasurementObj.Results.XStart
				' GetMeasXIncrement returns Object, so it is converted here. In swept mode this is
				' the computed span divided by points minus one, not the stored XIncrement.
				Dim dStep As Double = CType(GetMeasXIncrement(), Double)

				' Measurement Port 1
				'
				FormatLengthMeasureCSV(orefIS.MeasState.MeasurementObj.Results.Port1, orefIS.MeasState.MeasurementObj.Settings, "Measurement Length Data", aExportList)

				' Both measurement ports share the same start and step, so their X columns line up
				' row for row.
				FormatPortCSV(orefIS.MeasState.MeasurementObj.Results.Port1, dStart, dStep, "Measurement (Data Relative to Normalization)", aExportList)

				' Measurement Port 2
				'
				FormatLengthMeasureCSV(orefIS.MeasState.MeasurementObj.Results.Port2, orefIS.MeasState.MeasurementObj.Settings, "Measurement Length Data", aExportList)

				FormatPortCSV(orefIS.MeasState.MeasurementObj.Results.Port2, dStart, dStep, "Measurement (Data Relative to Normalization)", aExportList)

				' The analysis-graph section is written only with raw data enabled and uses the
				' measurement's X scale for every trace.
				FormatPortCSVFromImage(orefIS.MeasState.MeasurementObj.Results.AnalysisData, dStart, dStep, aExportList)
			End If

			' Without a normalization state, the file ends after the measurement sections; no
			' placeholder is written.
			If Not IsNothing(orefIS.NormState) Then
				If (mDoTraceWithState) Then
					FormatStateCSV(orefIS.NormState, aExportList)
				End If

				If (mDoTraceWithRawData) Then

					' Get the X-axis start and step sizes
					'
					Dim dStart As Double = orefIS.NormState.NormalizationObj.Results.XStart
					' Normalization rows get their own start and step, which can differ from the
					' measurement's.
					Dim dStep As Double = CType(GetNormXIncrement(), Double)

					' Normaliation Port 1
					'
					FormatLengthMeasureCSV(orefIS.NormState.NormalizationObj.Results.Port1, orefIS.NormState.NormalizationObj, "Normalization Length Data", aExportList)

					' Port arguments here are the normalization port type, so the two-column (GD
					' and gain) FormatPortCSV overload and the MeasSettingsCopy-based
					' FormatLengthMeasureCSV overload are used.
					FormatPortCSV(orefIS.NormState.NormalizationObj.Results.Port1, dStart, dStep, "Normalization (Raw Data)", aExportList)

					' Normaliation Port 2
					'
					FormatLengthMeasureCSV(orefIS.NormState.NormalizationObj.Results.Port2, orefIS.NormState.NormalizationObj, "Normalization Length Data", aExportList)

					FormatPortCSV(orefIS.NormState.NormalizationObj.Results.Port2, dStart, dStep, "Normalization (Raw Data)", aExportList)

					' Per-port PDA tables follow both normalization port blocks.
					FormatPDACSV(orefIS.NormState.NormalizationObj.Results.Port1, "Port 1", aExportList)

					FormatPDACSV(orefIS.NormState.NormalizationObj.Results.Port2, "Port 2", aExportList)

				End If
			End If

			' Or evaluates both sides. A non-empty name is replaced whenever GenerateTheFilename
			' is set.
			If (sNameFile.Length = 0 Or mGenerateTheFilename = True) Then
				sNameFile = CreateExportFilename()
			End If

			' Stored before writing, so NameFile reports this name even if the write fails.
			mNameFile = sNameFile
			WriteToFile(sNameFile, aExportList)
		Catch ex As ApplicationException
			' Both branches wrap the same way; an existing ApplicationException gets one more
			' layer rather than being rethrown as is.
			Throw New ApplicationException(ex.Message, ex)
		Catch ex As Exception
			Throw New ApplicationException(ex.Message, ex)
		End Try
	End Sub


	''' <summary>
	''' Returns an Object holding the FileInfo.Exists result.
	''' </summary>
	Private Function FileExists(ByVal filename As String)
		Dim f As New FileInfo(filename)
		If f.Exists Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' The whole list is rendered in memory first so its exact byte size can be passed to the
	''' free-space check. Nothing touches the target file unless that check passes.
	''' </summary>
	Private Sub WriteToFile(ByVal sNameFile As String, ByRef aExportList As ArrayList, Optional ByVal bReplace As Boolean = False)
		Try

			' Create memory stream so we can tell how big the file is before actually writing to disk.
			'
			Dim umsFile As MemoryStream
			Dim ufsFile As FileStream
			Dim swFile As StreamWriter
			Dim sLine As String

			' StreamWriter over a stream defaults to UTF-8 without a byte-order mark, so the size
			' checked is the UTF-8 byte count.
			umsFile = New MemoryStream()
			swFile = New StreamWriter(umsFile)
			For Each sLine In aExportList
				swFile.WriteLine(sLine)
			Next

			' The writer must be flushed before Length is read, or buffered characters would be
			' missing from the size check and from the output.
			swFile.Flush()
			umsFile.Flush()

			Dim hasSpace As Boolean
			' The check is made against the target path with the size of this batch only, not the
			' size of the file after appending.
			hasSpace = ODASystem.CheckForFreeSpace(sNameFile, umsFile.Length)

			If (hasSpace) Then
				' While collecting after each measurement, records accumulate in one file;
				' otherwise, and always for bReplace, the file is replaced. FileShare.None in
				' the Create case blocks other opens until Close.
				If (mCollectAfterMeasurement And Not bReplace) Then
					' Create a file stream for this exported array of strings and write it to disk.
					ufsFile = New FileStream(sNameFile, FileMode.Append)
					' Reset after the free-space check passes and the file is opened, so a
					' failure to get space or to open leaves the counter unchanged.
					mCollectSweepCtr = 0
				Else
					' Create truncates any existing file, so in non-collect mode each export holds
					' exactly one record.
					ufsFile = New FileStream(sNameFile, FileMode.Create, FileAccess.Write, FileShare.None)
				End If

				Try
					' WriteTo copies the whole MemoryStream regardless of its current position.
					umsFile.WriteTo(ufsFile)

					ufsFile.Flush()
				Finally
					' Clean up files
					swFile.Close()
					umsFile.Close()
					ufsFile.Close()
				End Try
			Else
				Throw New ApplicationException("Insufficient Disk Space")
			End If


		Catch ex As Exception

			' Every failure, including the disk-space one, leaves this method as a new
			' ApplicationException carrying the original message.
			Dim sMessage As String

			sMessage = ex.Message.Replace(Chr(10), "")          'Replace new lines and carriage returns
			sMessage = sMessage.Replace(Chr(13), "")            'with empty strings because a filename cannot

			Throw New ApplicationException(ex.Message)          'have them in it.  This is used to save the file.
		End Try
	End Sub

	''' <summary>
	''' Maps the three known dispersion modes to display text. Any other mode leaves the result as
	''' Nothing, which concatenates as an empty value in the row.
	''' </summary>
	Private Function GetDispersionMode(ByVal dispMode As InstrumentObjects.ODACommon.eDispersionMode) As String
		Select Case dispMode
			Case InstrumentObjects.ODACommon.eDispersionMode.GDCDDGDPDLStepped
				GetDispersionMode = "GD/CD + DGD/PDL Stepped"
			Case InstrumentObjects.ODACommon.eDispersionMode.GDCDStepped
				GetDispersionMode = "GD/CD Stepped"
			Case InstrumentObjects.ODACommon.eDispersionMode.GDCDSwept
				GetDispersionMode = "GD/CD Swept"
		End Select
	End Function

	''' <summary>
	''' Writes the measurement settings block. The body runs only when Settings is set, but most
	''' values come from MeasurementObj.Results. Swept mode writes a trace-point count; stepped
	''' modes write the step and the samples per step.
	''' </summary>
	Private Sub FormatStateCSV(ByVal theState As MeasurementState, ByRef aExportStateList As ArrayList)
		Try
			aExportStateList.Add("")
			aExportStateList.Add("========================================")
			aExportStateList.Add("Measurement State Settings")
			aExportStateList.Add("========================================")
			' With Settings missing, only the header and a trailing blank line are written.
			If Not IsNothing(theState.MeasurementObj.Settings) Then
				Dim theState_Meas_Settings As InstrumentObjects.ODASettings = theState.MeasurementObj.Settings

				aExportStateList.Add("Dispersion Measurement Type:" & COLUMN_DELIMETER + GetDispersionMode(theState.MeasurementObj.Results.DispersionMode))
				aExportStateList.Add("Start X-Axis:" & COLUMN_DELIMETER + theState.MeasurementObj.Results.XStart.ToString + COLUMN_DELIMETER + "nm")

				aExportStateList.Add("Stop X-Axis:" & COLUMN_DELIMETER + theState.MeasurementObj.Results.XStop.ToString + COLUMN_DELIMETER + "nm")

				' CInt writes the numeric value of the trace-points enum, not its name.
				If theState.MeasurementObj.Results.DispersionMode = InstrumentObjects.ODACommon.eDispersionMode.GDCDSwept Then
					aExportStateList.Add("Trace Points:" & COLUMN_DELIMETER & CInt(theState.MeasurementObj.Results.TracePointsSweptMode).ToString)
				Else
					aExportStateList.Add("Step X-Axis:" & COLUMN_DELIMETER + GetMeasXIncrement().ToString + COLUMN_DELIMETER + "nm")
					aExportStateList.Add("Samples Per WL (Step):" & COLUMN_DELIMETER & theState_Meas_Settings.Sensitivity.SamplesPerWavelengthStep.ToString)
				End If

				' Export RF Mod Frequency
				If theState.MeasurementObj.Results.RFModulationFrequency = -1 Then
					' A modulation frequency of -1 is written as Auto, with an empty unit cell to
					' keep the column count.
					aExportStateList.Add("Mod Frequency:" & COLUMN_DELIMETER + "Auto" & COLUMN_DELIMETER)
				Else
					aExportStateList.Add("Mod Frequency:" & COLUMN_DELIMETER + theState.MeasurementObj.Results.RFModulationFrequency.ToString + COLUMN_DELIMETER + "Hz")
				End If

				aExportStateList.Add("IF Bandwidth:" & COLUMN_DELIMETER + CInt(theState.MeasurementObj.Results.IFBandwidth).ToString + COLUMN_DELIMETER + "Hz")
				aExportStateList.Add("TLS Power Level: " & COLUMN_DELIMETER & theState.MeasurementObj.Results.TLSHighPower.ToString + COLUMN_DELIMETER + "dBm")

				theState_Meas_Settings = Nothing
			End If
			aExportStateList.Add("")

		Catch ex As Exception
			' The method name is prefixed to the message so the wrapped exception shows which
			' section failed.
			Throw New Engine.ODA_FileIOException("FormatStateCSV:" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' True when either port's gain array has at least two elements (upper bound above 0); a
	''' single-element or missing array counts as no data.
	''' </summary>
	Private Function NormDataExists(ByVal theState As NormalizationState) As Boolean
		If Not IsNothing(theState.NormalizationObj.Results.Port1.Gain.RawData) Then
			If (theState.NormalizationObj.Results.Port1.Gain.RawData.GetUpperBound(0) > 0) Then
				Return True
			End If
		End If

		If Not IsNothing(theState.NormalizationObj.Results.Port2.Gain.RawData) Then
			If (theState.NormalizationObj.Results.Port2.Gain.RawData.GetUpperBound(0) > 0) Then
				Return True
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' Normalization counterpart of the settings block. The dispersion type is written as the enum
	''' name rather than GetDispersionMode's text. The bias line depends only on Results being set,
	''' not on MeasSettingsCopy.
	''' </summary>
	Private Sub FormatStateCSV(ByVal theState As NormalizationState, ByRef aExportStateList As ArrayList)
		Try
			aExportStateList.Add("")
			aExportStateList.Add("========================================")
			aExportStateList.Add("Normalization State Settings")
			aExportStateList.Add("========================================")
			' Without usable gain data on either port, only the "No Normalization Data" line
			' appears between the header and the blank line.
			If NormDataExists(theState) Then
				If Not IsNothing(theState.NormalizationObj.MeasSettingsCopy) Then


					' The settings rows are guarded by MeasSettingsCopy but read their values from
					' Results.
					aExportStateList.Add("Dispersion Measurement Type:" & COLUMN_DELIMETER + theState.NormalizationObj.Results.DispersionMode.ToString)
					aExportStateList.Add("Start X-Axis:" & COLUMN_DELIMETER + theState.NormalizationObj.Results.XStart.ToString + COLUMN_DELIMETER + "nm")
					aExportStateList.Add("Stop X-Axis:" & COLUMN_DELIMETER + theState.NormalizationObj.Results.XStop.ToString + COLUMN_DELIMETER + "nm")


					If theState.NormalizationObj.Results.DispersionMode = InstrumentObjects.ODACommon.eDispersionMode.GDCDSwept Then
						aExportStateList.Add("Trace Points: " & COLUMN_DELIMETER & CInt(theState.NormalizationObj.Results.TracePointsSweptMode).ToString)
					Else
						aExportStateList.Add("Step X-Axis:" & COLUMN_DELIMETER + GetNormXIncrement().ToString + COLUMN_DELIMETER + "nm")
						aExportStateList.Add("Samples Per WL (Step): " & COLUMN_DELIMETER & theState.NormalizationObj.Results.SamplesPerWavelengthStep.ToString)
					End If

					' Export RF Mod Frequency
					If theState.NormalizationObj.Results.RFModulationFrequency = -1 Then
						aExportStateList.Add("Mod Frequency:" & COLUMN_DELIMETER + "Auto" & COLUMN_DELIMETER)
					Else
						aExportStateList.Add("Mod Frequency:" & COLUMN_DELIMETER + theState.NormalizationObj.Results.RFModulationFrequency.ToString & COLUMN_DELIMETER + "Hz")
					End If
					aExportStateList.Add("IF Bandwidth:" & COLUMN_DELIMETER + CInt(theState.NormalizationObj.Results.IFBandwidth).ToString + COLUMN_DELIMETER + "Hz")
					aExportStateList.Add("TLS Power Level:" & COLUMN_DELIMETER + theState.NormalizationObj.Results.TLSHighPower.ToString + COLUMN_DELIMETER + "dBm")
				End If
				' The bias value comes from ModBiasVoltage, not from Results, even though Results
				' is what is tested.
				If Not IsNothing(theState.NormalizationObj.Results) Then
					aExportStateList.Add("Modulator Bias(V): " & COLUMN_DELIMETER & theState.NormalizationObj.ModBiasVoltage.RawDataValue.ToString)
				End If
			Else
				' With no usable gain data, only this line appears between the header and the
				' trailing blank line.
				aExportStateList.Add("No Normalization Data is available")
			End If
			aExportStateList.Add("")

		Catch ex As Exception
			Throw New Engine.ODA_FileIOException("FormatStateCSV:" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Writes up to two columns (GD then gain) plus a computed X column. A series is included only
	''' if it exists, is non-empty and its first value is not NaN. Rows are driven by the gain
	''' array's length.
	''' </summary>
	Private Sub FormatPortCSV(ByVal thePort As InstrumentObjects.ODANormPort, ByVal xAxisStart As Double, ByVal stepSize As Double, ByVal sTitlePrefix As String, ByRef aExportResultsList As ArrayList)
		Try

			aExportResultsList.Add("")
			aExportResultsList.Add("========================================")
			aExportResultsList.Add(sTitlePrefix & " - " & thePort.Name)
			aExportResultsList.Add("========================================")

			Dim sCurRowResults As String = ""
			Dim sTitleResults As String = ""
			Dim rowCtr As Integer = 0
			Dim dataGainPtCtr As Integer = 0
			Dim dataMaxPtCtr As Integer = 0

			' The upper bound, not the length, is stored, so later comparisons use inclusive
			' indexes.
			If Not IsNothing(thePort.GD.RawData) Then
				If thePort.GD.RawData.Length > 0 Then
					If Not Double.IsNaN(thePort.GD.RawData(0)) Then
						sTitleResults = sTitleResults + thePort.GD.Name + " (ps)" + COLUMN_DELIMETER
						dataMaxPtCtr = thePort.GD.RawData.GetUpperBound(0)
					End If
				End If
			End If

			If Not IsNothing(thePort.Gain.RawData) Then
				If thePort.Gain.RawData.Length > 0 Then
					If Not Double.IsNaN(thePort.Gain.RawData(0)) Then
						sTitleResults = sTitleResults + "Gain/Loss (dB)" + COLUMN_DELIMETER
						dataGainPtCtr = thePort.Gain.RawData.GetUpperBound(0)
					End If
				End If
			End If

			' The trailing delimiter is dropped and the X label prepended. With no usable series,
			' a "No data available" line is written instead.
			If sTitleResults.Length > 0 Then
				sTitleResults = sTitleResults.Remove(sTitleResults.Length - 1, 1)
				sTitleResults = "X-Axis (nm)" + COLUMN_DELIMETER + sTitleResults
				aExportResultsList.Add(sTitleResults)
				Dim dXPos As Double
				' With GD of upper bound 2 and gain of upper bound 4, rows 3 and 4 start with an
				' empty GD cell followed by the delimiter, so gain stays in its own column.
				For rowCtr = 0 To (thePort.Gain.RawData.GetUpperBound(0))
					sCurRowResults = ""
					If (dataMaxPtCtr > 0) Then
						If (rowCtr <= dataMaxPtCtr) Then
							sCurRowResults = sCurRowResults + thePort.GD.RawData(rowCtr).ToString
						End If
						sCurRowResults = sCurRowResults + COLUMN_DELIMETER
					End If

					If (dataGainPtCtr > 0) Then
						If (rowCtr <= dataGainPtCtr) Then
							sCurRowResults = sCurRowResults + thePort.Gain.RawData(rowCtr).ToString
						End If
						sCurRowResults = sCurRowResults + COLUMN_DELIMETER
					End If
					If (sCurRowResults.Length > 0) Then
						sCurRowResults = sCurRowResults.Remove(sCurRowResults.Length - 1, 1)
						' X is linear in the row index: with start 1530 and step 0.5, row 4 is
						' written as 1532.
						dXPos = xAxisStart + (stepSize * rowCtr)
						sCurRowResults = dXPos.ToString + COLUMN_DELIMETER + sCurRowResults
						aExportResultsList.Add(sCurRowResults)
					End If
				Next
			Else
				aExportResultsList.Add("No data available")
			End If
			aExportResultsList.Add("")

		Catch ex As Exception
			Throw New Engine.ODA_FileIOException("FormatResultsCSV:" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Writes the length mode, then either the measured length with its refractive index
	''' (automatic) or the specified length for this port (manual). The list is passed ByVal, but it
	''' is a reference, so rows still reach the caller's list.
	''' </summary>
	Private Sub FormatLengthMeasureCSV(ByVal thePort As InstrumentObjects.ODAMeasPort, ByVal theSettings As InstrumentObjects.ODASettings, ByVal sTitlePrefix As String, ByVal aExportResultsList As ArrayList)
		Try
			Dim sData As String = ""
			aExportResultsList.Add("")
			aExportResultsList.Add("========================================")
			aExportResultsList.Add(sTitlePrefix & " - " & thePort.Name)
			aExportResultsList.Add("========================================")

			'Export Length Mode
			sData = "Length Mode:" & COLUMN_DELIMETER & theSettings.Length.LengthMode.ToString
			aExportResultsList.Add(sData)
			' Modes other than automatic and manual write only the mode line.
			Select Case theSettings.Length.LengthMode
				Case InstrumentObjects.ODALength.eLengthMode.AutomaticMode
					sData = "Measured Length:" & COLUMN_DELIMETER + thePort.FiberLengthResults.ToString + COLUMN_DELIMETER + "(meters)"
					aExportResultsList.Add(sData)
					sData = "Index Of Refraction (n = ):" & COLUMN_DELIMETER + theSettings.Length.IndexOfRefraction.ToString
					aExportResultsList.Add(sData)
				Case InstrumentObjects.ODALength.eLengthMode.ManualMode
					' The port is identified by its Name text; anything other than "Port 2" uses
					' the port 1 value.
					sData = "Specified Length:" & COLUMN_DELIMETER + IIf(thePort.Name = "Port 2", theSettings.Length.SpecifiedLengthPort2, theSettings.Length.SpecifiedLengthPort1).ToString + COLUMN_DELIMETER + "(meters)"
					aExportResultsList.Add(sData)
			End Select

			' Mean DGD is reported only for measurement ports; the normalization overload has no
			' equivalent.
			If IsRawDataValid(thePort.PMD.RawData) Then
				Dim dMeanDGD As Double = CalculateMeanDGD(thePort.PMD.RawData)
				sData = "Mean DGD:" & COLUMN_DELIMETER + dMeanDGD.ToString + COLUMN_DELIMETER + "(ps)"
				aExportResultsList.Add(sData)
			End If

			aExportResultsList.Add("")
		Catch ex As Exception
			Throw New Engine.ODA_FileIOException("FormatLengthMeasureCSV:" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Plain arithmetic mean: {1, 2, 3} gives 2. Returns 0 for missing, empty or NaN-led data, but
	''' a NaN later in the array makes the result NaN.
	''' </summary>
	Private Function CalculateMeanDGD(ByVal DGDRawData As Double()) As Double
		Dim idx As Integer
		Dim dMeanDGD As Double
		If IsRawDataValid(DGDRawData) = False Then
			Return 0
		End If
		' dMeanDGD starts at 0 because VB initializes local Doubles to zero.
		For idx = 0 To DGDRawData.GetUpperBound(0)
			dMeanDGD = dMeanDGD + DGDRawData(idx)
		Next
		dMeanDGD = dMeanDGD / DGDRawData.Length
		Return dMeanDGD
	End Function

	''' <summary>
	''' Same layout as the measurement-port overload, but mode, index and specified lengths come
	''' from the normalization's MeasSettingsCopy.
	''' </summary>
	Private Sub FormatLengthMeasureCSV(ByVal thePort As InstrumentObjects.ODANormPort, ByVal theSettings As InstrumentObjects.ODANormal, ByVal sTitlePrefix As String, ByVal aExportResultsList As ArrayList)
		Try
			Dim sData As String = ""
			aExportResultsList.Add("")
			aExportResultsList.Add("========================================")
			aExportResultsList.Add(sTitlePrefix & " - " & thePort.Name)
			aExportResultsList.Add("========================================")

			'Export Length Mode
			sData = "Length Mode:" & COLUMN_DELIMETER & theSettings.MeasSettingsCopy.Length.LengthMode.ToString
			aExportResultsList.Add(sData)
			' Modes other than automatic and manual write only the mode line.
			Select Case theSettings.MeasSettingsCopy.Length.LengthMode
				Case InstrumentObjects.ODALength.eLengthMode.AutomaticMode
					sData = "Measured Length:" & COLUMN_DELIMETER + thePort.FiberLengthResults.ToString + COLUMN_DELIMETER + "(meters)"
					aExportResultsList.Add(sData)
					sData = "Index Of Refraction (n = ):" & COLUMN_DELIMETER + theSettings.MeasSettingsCopy.Length.IndexOfRefraction.ToString
					aExportResultsList.Add(sData)
				Case InstrumentObjects.ODALength.eLengthMode.ManualMode
					sData = "Specified Length:" & COLUMN_DELIMETER + IIf(thePort.Name = "Port 2", theSettings.MeasSettingsCopy.Length.SpecifiedLengthPort2, theSettings.MeasSettingsCopy.Length.SpecifiedLengthPort1).ToString + COLUMN_DELIMETER + "(meters)"
					aExportResultsList.Add(sData)
			End Select


			aExportResultsList.Add("")
		Catch ex As Exception
			Throw New Engine.ODA_FileIOException("FormatLengthMeasureCSV:" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Writes one table per PDAArray entry: a modulation-frequency banner, a fixed header, then one
	''' row per PDA element. The element index fills the Reference Level column.
	''' </summary>
	Private Sub FormatPDACSV(ByVal normalSettings As InstrumentObjects.ODANormPort, ByVal portName As String, ByRef aExportResultsList As ArrayList)
		Dim sCurRowResults As String = ""
		Dim sTitleResults As String = ""
		Dim rowCtr As Integer = 0
		Dim arrayCtr As Integer = 0
		Dim dataMaxPtCtr As Integer = 0
		Dim dataMaxElement As Integer = 0
		Try

			aExportResultsList.Add("")
			aExportResultsList.Add("========================================")
			aExportResultsList.Add(normalSettings.PDA.Name & " " & portName)
			aExportResultsList.Add("========================================")

			' When PDAArray is Nothing, "No data available" is written instead of any tables.
			If Not IsNothing(normalSettings.PDA.PDAArray) Then
				sTitleResults = sTitleResults & normalSettings.PDA.Name & COLUMN_DELIMETER
				dataMaxPtCtr = normalSettings.PDA.PDAArray.GetUpperBound(0)
				sTitleResults = sTitleResults.Remove(sTitleResults.Length - 1, 1)
				Dim elementData As InstrumentObjects.ODAPdaDataElement
				For arrayCtr = 0 To dataMaxPtCtr
					aExportResultsList.Add("--------------------------------------------")
					' Each PDAArray entry gets its own modulation-frequency banner and column
					' header.
					aExportResultsList.Add("Modulation Frequency: " & normalSettings.PDA.PDAArray(arrayCtr).ModulationFrequency.ToString)
					aExportResultsList.Add("--------------------------------------------")
					aExportResultsList.Add("Reference Level" & COLUMN_DELIMETER & "Loss (dB)" & COLUMN_DELIMETER & _
										   "Phase (deg)" & COLUMN_DELIMETER & "Phase Noise (deg)" & COLUMN_DELIMETER & "Gain Noise (dB)")
					' Every PDAArray entry must have a PDAElements array; a missing one throws and
					' is wrapped below.
					dataMaxElement = normalSettings.PDA.PDAArray(arrayCtr).PDAElements.GetUpperBound(0)
					For rowCtr = 0 To dataMaxElement
						elementData = normalSettings.PDA.PDAArray(arrayCtr).PDAElements(rowCtr)
						' Column order maps Gain to Loss, Phase to Phase, SigmaGD to Phase Noise
						' and SigmaGain to Gain Noise.
						sCurRowResults = rowCtr.ToString
						sCurRowResults = sCurRowResults & COLUMN_DELIMETER & elementData.Gain.ToString
						sCurRowResults = sCurRowResults & COLUMN_DELIMETER & elementData.Phase.ToString
						sCurRowResults = sCurRowResults & COLUMN_DELIMETER & elementData.SigmaGD.ToString
						sCurRowResults = sCurRowResults & COLUMN_DELIMETER & elementData.SigmaGain.ToString
						aExportResultsList.Add(sCurRowResults)
						elementData = Nothing
					Next
				Next
			Else
				aExportResultsList.Add("No data available")
			End If
			aExportResultsList.Add("")
		Catch ex As Exception
			Throw New Engine.ODA_FileIOException("FormatResultsCSV:" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Measurement-port table with up to four columns (GD, gain, DGD from PMD, PDL) plus a CD pair.
	''' The CD pair is its own X column and value, placed half a step after each sample row.
	''' </summary>
	Private Sub FormatPortCSV(ByVal thePort As InstrumentObjects.ODAMeasPort, ByVal xAxisStart As Double, ByVal stepSize As Double, ByVal sTitlePrefix As String, ByVal aExportResultsList As ArrayList)
		Try
			aExportResultsList.Add("")
			aExportResultsList.Add("========================================")
			aExportResultsList.Add(sTitlePrefix & " - " & thePort.Name)
			aExportResultsList.Add("========================================")

			Dim sCurRowResults As String = ""
			Dim sTitleResults As String = ""
			Dim rowCtr As Integer = 0
			Dim dataCDPtCtr As Integer = 0
			Dim dataGDPtCtr As Integer = 0
			Dim dataGainPtCtr As Integer = 0
			Dim dataPMDPtCtr As Integer = 0
			Dim dataPDLPtCtr As Integer = 0

			' The header starts with the X label, so even with no valid series it is never empty
			' before the trailing character is removed.
			sTitleResults = "X-Axis (nm)" + COLUMN_DELIMETER + sTitleResults

			If IsRawDataValid(thePort.GD.RawData) Then
				sTitleResults = sTitleResults + thePort.GD.Name + " (ps)" + COLUMN_DELIMETER
				dataGDPtCtr = thePort.GD.RawData.GetUpperBound(0)
			End If

			If IsRawDataValid(thePort.Gain.RawData) Then
				sTitleResults = sTitleResults + "Gain/Loss (dB)" + COLUMN_DELIMETER
				dataGainPtCtr = thePort.Gain.RawData.GetUpperBound(0)
			End If

			If IsRawDataValid(thePort.PMD.RawData) Then
				sTitleResults = sTitleResults + "DGD (ps)" + COLUMN_DELIMETER
				dataPMDPtCtr = thePort.PMD.RawData.GetUpperBound(0)
			End If

			If IsRawDataValid(thePort.PDL.RawData) Then
				sTitleResults = sTitleResults + thePort.PDL.Name + " (dB)" + COLUMN_DELIMETER
				dataPDLPtCtr = thePort.PDL.RawData.GetUpperBound(0)
			End If

			' Drops the trailing delimiter of the last included column; with no series, this
			' removes the separator after the X label.
			sTitleResults = sTitleResults.Remove(sTitleResults.Length - 1, 1)

			' CD columns are added after the trim, with their own separator in front, so no
			' trailing delimiter is left.
			If IsRawDataValid(thePort.CD.RawData) Then
				If sTitleResults.Length > 0 Then
					sTitleResults = sTitleResults + COLUMN_DELIMETER
				End If

				sTitleResults = sTitleResults + "CD X-Axis (nm)" + COLUMN_DELIMETER + "CD (ps/nm)"
				dataCDPtCtr = thePort.CD.RawData.GetUpperBound(0)
			End If

			' The table is written if any single series is valid; otherwise only "No data
			' available" appears.
			If IsRawDataValid(thePort.CD.RawData) Or _
			IsRawDataValid(thePort.GD.RawData) Or _
			IsRawDataValid(thePort.Gain.RawData) Or _
			IsRawDataValid(thePort.PMD.RawData) Or _
			IsRawDataValid(thePort.PDL.RawData) Then

				aExportResultsList.Add(sTitleResults)

				' Row count comes from the gain array. Shorter series leave empty cells but keep
				' their delimiters, so columns stay aligned.
				For rowCtr = 0 To (thePort.Gain.RawData.GetUpperBound(0))
					sCurRowResults = ""
					If (dataGDPtCtr > 0) Then
						If (rowCtr <= dataGDPtCtr) Then
							sCurRowResults = sCurRowResults + thePort.GD.RawData(rowCtr).ToString
						End If
						sCurRowResults = sCurRowResults + COLUMN_DELIMETER
					End If

					If (dataGainPtCtr > 0) Then
						If (rowCtr <= dataGainPtCtr) Then
							sCurRowResults = sCurRowResults + thePort.Gain.RawData(rowCtr).ToString
						End If
						sCurRowResults = sCurRowResults + COLUMN_DELIMETER
					End If

					If (dataPMDPtCtr > 0) Then
						If (rowCtr <= dataPMDPtCtr) Then
							sCurRowResults = sCurRowResults + thePort.PMD.RawData(rowCtr).ToString
						End If
						sCurRowResults = sCurRowResults + COLUMN_DELIMETER
					End If

					If (dataPDLPtCtr > 0) Then
						If (rowCtr <= dataPDLPtCtr) Then
							sCurRowResults = sCurRowResults + thePort.PDL.RawData(rowCtr).ToString
						End If
						sCurRowResults = sCurRowResults + COLUMN_DELIMETER
					End If

					If (dataCDPtCtr > 0) Then
						Dim dXPos As Double
						If (rowCtr <= dataCDPtCtr) Then
							' CD sits at the midpoint between samples: with start 1530 and step
							' 0.5, row 2 gets CD X 1531.25, while the main X is 1531.
							dXPos = xAxisStart + (stepSize * rowCtr) + (stepSize / 2)
							sCurRowResults = sCurRowResults + dXPos.ToString
							sCurRowResults = sCurRowResults + COLUMN_DELIMETER + thePort.CD.RawData(rowCtr).ToString
						End If
						sCurRowResults = sCurRowResults + COLUMN_DELIMETER
					End If
					If (sCurRowResults.Length > 0) Then
						' Trims only when the row ends with the separator, because a row ending in
						' a CD value has none.
						If sCurRowResults.EndsWith(COLUMN_DELIMETER) Then
							sCurRowResults = sCurRowResults.Remove(sCurRowResults.Length - 1, 1)
						End If
						Dim dXPos As Double
						' The main X column is prepended last, so it is always the first cell.
						dXPos = xAxisStart + (stepSize * rowCtr)
						sCurRowResults = dXPos.ToString + COLUMN_DELIMETER + sCurRowResults
						aExportResultsList.Add(sCurRowResults)
					End If
				Next

			Else
				aExportResultsList.Add("No data available")
			End If
			aExportResultsList.Add("")

		Catch ex As Exception
			Throw New Engine.ODA_FileIOException("FormatResultsCSV:" & ex.Message)
		End Try
	End Sub


	''' <summary>
	''' Selects which single header line WriteCurveFitHeader emits for a trace.
	''' </summary>
	Enum enumCurveFitDataType
		MeasurementType
		AlgorithmTitle
		PortNum
		Algorithm
		Equation
		SmoothParameter
		GraphPosition
	End Enum

	''' <summary>
	''' Emits one header line of the selected kind for one graph trace, and nothing if that trace
	''' has no data. The Equation kind can emit several lines, one per CR/LF-separated line of the
	''' equation text.
	''' </summary>
	Private Sub WriteCurveFitHeader(ByVal CurveFitDataType As enumCurveFitDataType, ByVal theGraphData As InstrumentObjects.ODAAnalysisData, ByVal graphCtr As Integer, ByVal traceCtr As Integer, ByRef aExportResultsList As ArrayList)

		Dim bFirstLine As Boolean
		Dim nEqLinePosn As Integer
		Dim nPos As Integer
		Dim sEqnLine As String
		Dim sCurEqPt As String
		Dim sTitle As String = ""

		' Every header kind is skipped for a trace without data, matching the skip in
		' FormatPortCSVFromImage.
		If IsNothing(theGraphData.Graph(graphCtr).Trace(traceCtr).Data) Then
			Return
		End If

		Select Case CurveFitDataType
			Case enumCurveFitDataType.MeasurementType
				aExportResultsList.Add("Measurement Type:" & COLUMN_DELIMETER & theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType.ToString)
			Case enumCurveFitDataType.Algorithm
				aExportResultsList.Add("Algorithm Type:" & COLUMN_DELIMETER & theGraphData.Graph(graphCtr).Trace(traceCtr).AlgorithmType.ToString)
			Case enumCurveFitDataType.AlgorithmTitle
				aExportResultsList.Add("Algorithm:" & COLUMN_DELIMETER & theGraphData.Graph(graphCtr).Trace(traceCtr).AlgorithmName.ToString)
			Case enumCurveFitDataType.PortNum
				aExportResultsList.Add("Port Number:" & COLUMN_DELIMETER & theGraphData.Graph(graphCtr).Trace(traceCtr).Port.ToString)
			Case enumCurveFitDataType.SmoothParameter
				' An empty smoothing-parameter name writes no line at all.
				If theGraphData.Graph(graphCtr).Trace(traceCtr).SmoothParameterName.Length = 0 Then
					Exit Sub
				End If
				aExportResultsList.Add(theGraphData.Graph(graphCtr).Trace(traceCtr).SmoothParameterName.ToString & ":" & _
				COLUMN_DELIMETER & theGraphData.Graph(graphCtr).Trace(traceCtr).SmoothParameterValue.ToString)
			Case enumCurveFitDataType.Equation
				bFirstLine = True
				nEqLinePosn = 0
				nPos = 0
				' Example: "y = a+b" then CR/LF then "R2=0.99" yields "Equation:,y =, a+b" and
				' ",R2=,0.99".
				sEqnLine = theGraphData.Graph(graphCtr).Trace(traceCtr).Equation

				If sEqnLine.Length = 0 Then
					Exit Sub
				End If
				' A closing CR/LF ends the last line too, so it is written like the others.
				sEqnLine = sEqnLine & vbCr & vbLf

				nEqLinePosn = sEqnLine.IndexOf(vbCr & vbLf)

				While nEqLinePosn > -1

					sCurEqPt = ""
					If bFirstLine = True Then
						sCurEqPt = "Equation:"
						bFirstLine = False
					End If

					' Each search resumes at the previous CR/LF, so every segment after the
					' first starts with it, and the Replace below strips it.
					sCurEqPt = sCurEqPt & COLUMN_DELIMETER & sEqnLine.Substring(nPos, (nEqLinePosn - nPos))

					' Segments with no letter or digit are dropped, so blank lines, including the
					' one produced when the text already ends in CR/LF, are not written.
					If sCurEqPt.ToLower.IndexOfAny("abcdefghijklmnopqrstuvwxyz1234567890") > -1 Then
						sCurEqPt = sCurEqPt.Replace(vbCr & vbLf, "")	'remove CR/LF
						' Splitting after "=" moves the right-hand side into the next CSV cell.
						sCurEqPt = sCurEqPt.Replace("=", "=" & COLUMN_DELIMETER)
						aExportResultsList.Add(sCurEqPt)
					End If

					nPos = nEqLinePosn
					nEqLinePosn = sEqnLine.IndexOf(vbCr & vbLf, nEqLinePosn + 1)
				End While
			Case enumCurveFitDataType.GraphPosition
				' Graphs 0 to 3 map to the four quadrants. Other indexes leave the graph label
				' empty.
				Select Case graphCtr
					Case 0
						sTitle = "Upper Left Graph,"
					Case 1
						sTitle = "Lower Left Graph,"
					Case 2
						sTitle = "Upper Right Graph,"
					Case 3
						sTitle = "Lower Right Graph,"
				End Select

				Select Case traceCtr
					Case 0
						sTitle = sTitle + " Trace A"
					Case 1
						sTitle = sTitle + " Trace B"
				End Select

				' The comma inside the graph label acts as a separator, so "Trace A" or "Trace B"
				' lands in a cell of its own.
				sCurEqPt = sCurEqPt & "Trace Locale:" & COLUMN_DELIMETER & sTitle
				aExportResultsList.Add(sCurEqPt)

		End Select
	End Sub

	''' <summary>
	''' Prefixes the X label to a non-empty title, strips one trailing delimiter and adds it. The
	''' title is ByRef, so the caller's string is changed too. An empty title adds nothing.
	''' </summary>
	Private Sub AddToExportResults(ByVal xAxisTitle As String, ByRef sExportTitle As String, ByRef aExportResultsList As ArrayList)
		If sExportTitle.Length > 0 Then
			sExportTitle = xAxisTitle + COLUMN_DELIMETER + sExportTitle
			If sExportTitle.EndsWith(COLUMN_DELIMETER) Then
				sExportTitle = sExportTitle.Remove(sExportTitle.Length - 1, 1)
			End If
			aExportResultsList.Add(sExportTitle)
		End If
	End Sub

	''' <summary>
	''' Returns the trace's upper bound as an Object, or -1 when the data is missing or has at most
	''' one point. A 100-point trace gives 99, and a single point gives -1, so that trace is
	''' skipped.
	''' </summary>
	Private Function GetMaxNumberOfDataPoints(ByVal theGraphData As InstrumentObjects.ODAAnalysisData, ByVal graphCtr As Integer, ByVal tracectr As Integer)
		Dim nMaxDataCtr As Integer = 0
		GetMaxNumberOfDataPoints = -1

		If Not IsNothing(theGraphData.Graph(graphCtr).Trace(tracectr).Data) Then
			If theGraphData.Graph(graphCtr).Trace(tracectr).Data.GetUpperBound(0) > nMaxDataCtr Then
				GetMaxNumberOfDataPoints = theGraphData.Graph(graphCtr).Trace(tracectr).Data.GetUpperBound(0)
			End If
		End If

	End Function

	''' <summary>
	''' Walks all 8 slots (4 graphs by 2 traces) and writes a header block and a column table for
	''' each trace with at least two points. GD traces gain derived CD and CD-slope columns, and CD
	''' traces gain a CD-slope column. Every trace uses the measurement's start and step.
	''' </summary>
	Private Sub FormatPortCSVFromImage(ByVal theGraphData As InstrumentObjects.ODAAnalysisData, ByVal xAxisStart As Double, ByVal stepSize As Double, ByRef aExportResultsList As ArrayList)
		Try
			Dim dXPos As Double
			aExportResultsList.Add("")
			aExportResultsList.Add("========================================")
			aExportResultsList.Add("          Analysis Data")
			aExportResultsList.Add("========================================")

			Dim rowCtr As Integer
			Dim sCurColumnResults As String = ""
			Dim sTitleResults As String = ""
			Dim rowMaxPtCtr As Integer = 0
			Dim dataMaxPtCtr As Integer = 0
			Dim traceCtr As Integer = 0
			Dim graphCtr As Integer = 0
			Dim bTraceDataFound As Boolean = False

			' The graph and trace ranges here fix which slots WriteCurveFitHeader's position
			' labels can describe.
			For graphCtr = 0 To 3

				For traceCtr = 0 To 1

					' -1 means no data or a single point, and the slot is skipped entirely.
					rowMaxPtCtr = CInt(GetMaxNumberOfDataPoints(theGraphData, graphCtr, traceCtr))

					If rowMaxPtCtr > -1 Then
						aExportResultsList.Add("")
						aExportResultsList.Add("")
						bTraceDataFound = True
						WriteCurveFitHeader(enumCurveFitDataType.MeasurementType, theGraphData, graphCtr, traceCtr, aExportResultsList)
						WriteCurveFitHeader(enumCurveFitDataType.PortNum, theGraphData, graphCtr, traceCtr, aExportResultsList)
						WriteCurveFitHeader(enumCurveFitDataType.GraphPosition, theGraphData, graphCtr, traceCtr, aExportResultsList)
						WriteCurveFitHeader(enumCurveFitDataType.Algorithm, theGraphData, graphCtr, traceCtr, aExportResultsList)
						WriteCurveFitHeader(enumCurveFitDataType.AlgorithmTitle, theGraphData, graphCtr, traceCtr, aExportResultsList)
						WriteCurveFitHeader(enumCurveFitDataType.Equation, theGraphData, graphCtr, traceCtr, aExportResultsList)
						WriteCurveFitHeader(enumCurveFitDataType.SmoothParameter, theGraphData, graphCtr, traceCtr, aExportResultsList)
						aExportResultsList.Add("")

						sTitleResults = ""
						sTitleResults = sTitleResults & "XAxis (nm)" & COLUMN_DELIMETER
						' The column header depends on the trace's measurement type. A type not
						' listed leaves only the X label.
						Select Case theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType
							Case InstrumentObjects.ODACommon.eMeasurementType.CD
								sTitleResults = sTitleResults & theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType.ToString & " (ps/nm)" & COLUMN_DELIMETER
							Case InstrumentObjects.ODACommon.eMeasurementType.Gain
								sTitleResults = sTitleResults & "Gain/Loss (dB)" & COLUMN_DELIMETER
							Case InstrumentObjects.ODACommon.eMeasurementType.GD
								sTitleResults = sTitleResults & theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType.ToString & " (ps)" & COLUMN_DELIMETER
							Case InstrumentObjects.ODACommon.eMeasurementType.Length
								sTitleResults = sTitleResults & theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType.ToString & " (km)" & COLUMN_DELIMETER
							Case InstrumentObjects.ODACommon.eMeasurementType.None
								sTitleResults = sTitleResults & theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType.ToString & " ()" & COLUMN_DELIMETER
							Case InstrumentObjects.ODACommon.eMeasurementType.PDL
								sTitleResults = sTitleResults & theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType.ToString & " (dB)" & COLUMN_DELIMETER
							Case InstrumentObjects.ODACommon.eMeasurementType.PMD
								sTitleResults = sTitleResults & "DGD (ps)" & COLUMN_DELIMETER
						End Select

						' Header columns added here must match the optional cells appended per row
						' further down.
						If theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.GD Then
							sTitleResults = sTitleResults & "CD X-Axis (nm)" & COLUMN_DELIMETER & "CD Derived From GD (ps/nm)" & COLUMN_DELIMETER
						End If

						If theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.GD Or _
						theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.CD Then
							sTitleResults = sTitleResults & "CD Slope X-Axis (nm)" & COLUMN_DELIMETER & "CD Slope (ps/nm^2)" & COLUMN_DELIMETER
						End If
						If sTitleResults.EndsWith(COLUMN_DELIMETER) Then
							sTitleResults = sTitleResults.Remove(sTitleResults.Length - 1, 1)
						End If
						aExportResultsList.Add(sTitleResults)

						' Data rows keep their trailing delimiter, unlike the header line.
						For rowCtr = 0 To (rowMaxPtCtr)
							If Not IsNothing(theGraphData.Graph(graphCtr).Trace(traceCtr).Data) Then
								sCurColumnResults = ""

								' CD values are plotted half a step to the right, the same
								' midpoint convention as the port table.
								If theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.CD Then
									dXPos = xAxisStart + (stepSize * rowCtr) + (stepSize / 2)
								Else
									dXPos = xAxisStart + (stepSize * rowCtr)
								End If

								sCurColumnResults = sCurColumnResults & dXPos.ToString & COLUMN_DELIMETER
								sCurColumnResults = sCurColumnResults & theGraphData.Graph(graphCtr).Trace(traceCtr).Data(rowCtr).ToString & COLUMN_DELIMETER

								' Derived CD needs the next point, so the last row has no CD
								' cells.
								If (theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.GD) Then
									If rowCtr < rowMaxPtCtr Then
										Dim dCDSlope As Double = 0
										dXPos = xAxisStart + (stepSize * rowCtr) + (stepSize / 2)
										sCurColumnResults = sCurColumnResults & dXPos.ToString & COLUMN_DELIMETER

										dCDSlope = CalculateCDFromGD(theGraphData, graphCtr, traceCtr, rowCtr, stepSize)
										sCurColumnResults = sCurColumnResults + dCDSlope.ToString & COLUMN_DELIMETER
									End If
								End If

								' CD slope needs two consecutive CD values. For GD that reaches
								' two points ahead, so it stops one row earlier. GD of 10, 12 and
								' 15 ps with step 0.5 gives CD of 4 and 6 ps/nm and one slope of 4
								' ps/nm² at X start plus 0.5.
								If (theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.GD And rowCtr < (rowMaxPtCtr - 1)) Or _
								   theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.CD Then
									If rowCtr < rowMaxPtCtr Then
										Dim dSlope As Double = 0
										Dim dNextCD As Double = 0
										Dim dCurCD As Double = 0
										' The two X positions always differ by exactly stepSize,
										' so the slope is the CD difference divided by the step.
										dXPos = xAxisStart + (stepSize * rowCtr) + stepSize
										Dim dNextXPos As Double = xAxisStart + (stepSize * (rowCtr + 1)) + stepSize
										If theGraphData.Graph(graphCtr).Trace(traceCtr).MeasurementType = InstrumentObjects.ODACommon.eMeasurementType.GD Then
											dNextCD = CalculateCDFromGD(theGraphData, graphCtr, traceCtr, rowCtr + 1, stepSize)
											dCurCD = CalculateCDFromGD(theGraphData, graphCtr, traceCtr, rowCtr, stepSize)
										Else
											dNextCD = theGraphData.Graph(graphCtr).Trace(traceCtr).Data(rowCtr + 1)
											dCurCD = theGraphData.Graph(graphCtr).Trace(traceCtr).Data(rowCtr)
										End If

										' A stepSize of 0 gives an infinite or NaN slope rather
										' than an exception.
										dSlope = (dNextCD - dCurCD) / (dNextXPos - dXPos)
										sCurColumnResults = sCurColumnResults & dXPos.ToString & COLUMN_DELIMETER
										sCurColumnResults = sCurColumnResults + dSlope.ToString & COLUMN_DELIMETER
									End If
								End If
								aExportResultsList.Add(sCurColumnResults)
							End If
						Next
					End If
				Next
			Next

			' The placeholder is written only when no slot had usable data.
			If bTraceDataFound = False Then
				aExportResultsList.Add("No data available")
			End If

			aExportResultsList.Add("")

		Catch ex As Exception
			Throw New Engine.ODA_FileIOException("FormatResultsCSV:" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Forward difference of group delay per step: points 10 and 12 ps with a step of 0.5 nm give 4
	''' ps/nm. nIndex + 1 must be within the data.
	''' </summary>
	Private Function CalculateCDFromGD(ByVal theGraphData As InstrumentObjects.ODAAnalysisData, ByVal graphCtr As Integer, ByVal tracectr As Integer, ByVal nIndex As Integer, ByVal stepSize As Double) As Double
		Return (theGraphData.Graph(graphCtr).Trace(tracectr).Data(nIndex + 1) - theGraphData.Graph(graphCtr).Trace(tracectr).Data(nIndex)) / stepSize
	End Function

	''' <summary>
	''' A series is usable when it exists, is non-empty and its first element is not NaN; later
	''' elements are not inspected.
	''' </summary>
	Private Function IsRawDataValid(ByVal rawdata As Double()) As Boolean
		Dim bIsValid As Boolean = False
		If Not IsNothing(rawdata) Then
			If rawdata.Length > 0 Then
				If Not Double.IsNaN(rawdata(0)) Then
					bIsValid = True
				End If
			End If
		End If

		Return bIsValid
	End Function

	''' <summary>
	''' Returns an Object. Swept mode divides the X span by the numeric value of the trace-points
	''' enum minus one: a value of 501 over 1520 to 1570 nm gives 0.1 nm. Stepped modes return the
	''' stored XIncrement.
	''' </summary>
	Public Function GetMeasXIncrement()
		Dim m As InstrumentObjects.ODAMeasure = orefIS.MeasState.MeasurementObj
		If m.Results.DispersionMode = InstrumentObjects.ODACommon.eDispersionMode.GDCDSwept Then
			Dim dStepSize As Double
			Dim dTracePoints As Double
			' tp0 returns 0 before the division is reached.
			If m.Results.TracePointsSweptMode = InstrumentObjects.ODAResolution.eTracePointsSweptMode.tp0 Then
				Return 0
			End If
			' The enum's underlying numeric value is used directly as the point count.
			dTracePoints = m.Results.TracePointsSweptMode - 1
			dStepSize = (m.Results.XStop - m.Results.XStart) / dTracePoints
			Return dStepSize
		Else
			Return m.Results.XIncrement
		End If
	End Function

	''' <summary>
	''' Same calculation as GetMeasXIncrement, applied to the normalization results, including the
	''' early 0 for tp0.
	''' </summary>
	Public Function GetNormXIncrement()
		Dim dStepSize As Double
		Dim dTracePoints As Double
		Dim n As InstrumentObjects.ODANormal = orefIS.NormState.NormalizationObj
		If orefIS.NormState.NormalizationObj.Results.DispersionMode = InstrumentObjects.ODACommon.eDispersionMode.GDCDSwept Then
			If n.Results.TracePointsSweptMode = InstrumentObjects.ODAResolution.eTracePointsSweptMode.tp0 Then
				Return 0
			End If
			dTracePoints = n.Results.TracePointsSweptMode - 1
			dStepSize = (n.Results.XStop - n.Results.XStart) / dTracePoints
			Return dStepSize
		Else
			Return n.Results.XIncrement
		End If
	End Function


End Class

#End Region
