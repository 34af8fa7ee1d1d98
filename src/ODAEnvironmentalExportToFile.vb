' Exports measurement and normalization results to two comma-separated files for each collection
' event. The summary file gets a data row per event, and a companion file with the same name plus
' "raw" gets the full trace listings. ExportToFile drives the work: it picks the enabled ports,
' optionally skips sweeps, then passes two ByRef strings (column labels and values) through the
' state and statistics formatters, which always append to both strings together so the header and
' data columns line up. Trace and PDA tables go line by line into a separate list. WriteToFile
' appends both lists to disk, and the last label line is remembered so a header row is repeated
' only when the column layout changes or the file is new.
Imports System.IO
Imports Agilent.RALVITRA.Ag86038x.Engine
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects
''' <summary>
''' An instance keeps state between exports: the two line lists, the options object and, inside
''' ExportToFile, the label line of the previous export.
''' </summary>
Public Class ODAEnvironmentalExportToFile

    ''' <summary>
    ''' Holds the export options (which sections to write, file naming, collection frequency) and
    ''' the sweep counter that ExportToFile increments and WriteToFile resets. It must be assigned
    ''' before ExportToFile, otherwise the first access raises a NullReferenceException that reaches
    ''' the caller as an ODA_FileIOException.
    ''' </summary>
    Public Property ODAExportToFileObj() As ODAExportToFile
        Get
            Return m_ODAExportToFileObj
        End Get
        Set(ByVal Value As ODAExportToFile)
            m_ODAExportToFileObj = Value
        End Set
    End Property

    Private m_ODAExportToFileObj As ODAExportToFile

    ''' <summary>
    ''' Separates columns in every header and data line; formatters append it after each value, so
    ''' the summary lines end with a trailing delimiter, while the port tables strip the last one
    ''' from each row.
    ''' </summary>
    Private Const COLUMN_DELIMETER As String = ","
    ''' <summary>
    ''' Lines for the summary file: an optional header row followed by one data row per export.
    ''' </summary>
    Private aExportList As New ArrayList
    ''' <summary>
    ''' Lines for the companion raw file: a record divider, then per-port trace tables and PDA
    ''' tables.
    ''' </summary>
    Private aRawExportList As New ArrayList

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds a name from the current time: month abbreviation, day and year joined by underscores,
    ''' then 24-hour hours, minutes and seconds followed by the AM/PM designator, with a .csv
    ''' extension. Only a bare file name is produced, so it resolves against the process's current
    ''' directory, and two exports in the same second get the same name and append to one file.
    ''' </summary>
    Public Function CreateExportFilename() As Object
        Dim sFilename As String

        sFilename = Format(Now, "MMM_dd_yyyy") & Format(Now, "_HHmmsstt") & ".csv"

        Return sFilename

    End Function

    ''' <summary>
    ''' Opens each event's section of the raw file with a banner and the collection time, so the
    ''' appended raw file can be split back into events and matched to summary rows.
    ''' </summary>
    Private Sub RecordDivider(ByVal timeOfCollection As String, ByRef aExportStateList As ArrayList)
        aExportStateList.Add("********************************** Record Divider *****************************************************")
        aExportStateList.Add("Time Of Collection: " & timeOfCollection)
    End Sub

    ''******************************************************************************
    '' Procedure:      ExportToFile
    '' Description:    Export data for test environmental systems
    '' Arguments:      Optional ByRef sNameFile As String
    '' Returns:        N/A
    '' Calls:          CreateExportFilename, FormatStateCSV, FormatPortCSV,
    ''                FormatPDACSV, FormatEnvironmentalAvgs,
    ''                FileExists, WriteToFile
    ''
    ''******************************************************************************
    Public Sub ExportToFile(Optional ByRef sNameFile As String = "")
        Dim sStates As String
        Dim envDataOutputLine As String
        Dim sDate As String
        Dim fFileExists As Boolean
        Dim xAxisStart, xAxisIncr As Double
        Dim fPort1, fPort2 As Boolean
        Dim fPort1Norm As Boolean, fPort2Norm As Boolean
        ' A Static local keeps its value across calls on the same instance; it holds the label
        ' line of the previous export and starts as Nothing.
        Static bufferStates As String

        ' Every failure below, whether an ApplicationException from WriteToFile or an exception
        ' from a formatter, is rethrown as an ODA_FileIOException carrying the original message.
        Try
            ' The lists are fields reused by every call, so they are emptied first; without this,
            ' earlier events would be written again.
            Me.aExportList.Clear()
            Me.aRawExportList.Clear()

            ' * Environmental System adds calibrations for all ports all the same
            Select Case orefIS.MeasState.MeasurementObj.Settings.PortMode
                ' Maps the port mode to two flags. A mode other than these three leaves both
                ' false, which suppresses every port-gated section below and leaves only the time
                ' and state columns plus the PDA tables.
                Case ODACommon.ePortsEnabled.BothPortsEnabled
                    fPort1 = True
                    fPort2 = True
                Case ODACommon.ePortsEnabled.Port1Enabled
                    fPort1 = True
                Case ODACommon.ePortsEnabled.Port2Enabled
                    fPort2 = True
            End Select
            ' The NORM statistics test their own copies of the flags, which start equal to the
            ' measurement flags.
            fPort1Norm = fPort1
            fPort2Norm = fPort2

            ' *** NOTE: ****************************************************************
            ' Ignoring Environmental Checkboxes...No relevance for calibration unit.
            ' **************************************************************************

            ' * Only collect data if this parameter is false or if this parameter is
            ' * true, only collect every Nth sweep
            If m_ODAExportToFileObj.CollectAfterMeasurement = True Then
                ' The counter goes up once per sweep, and a record is written only when it reaches
                ' CollectionFrequency. WriteToFile puts it back to 0. With a frequency of 3,
                ' sweeps 1 and 2 return here and sweep 3 is written.
                m_ODAExportToFileObj.CollectSweepCtr += 1
                ' When CollectAfterMeasurement is false this test is never reached and every call
                ' writes. A CollectionFrequency of 1 or less also writes on every call, because
                ' the counter is at least 1 here once WriteToFile has reset it to 0.
                If m_ODAExportToFileObj.CollectSweepCtr < m_ODAExportToFileObj.CollectionFrequency Then
                    Exit Sub
                End If
            End If

            ' * Add time of collection event.
            sDate = Format(Now, "dddd MMM d yyyy") & _
                    Format(Now, " hh:mm:ss tt")

            ' sStates collects the column labels and envDataOutputLine the matching values. Both
            ' start as Nothing, which VB string concatenation treats as empty, and the collection
            ' time is always the first column.
            sStates = sStates & "Time Of Collection:" & COLUMN_DELIMETER
            envDataOutputLine = envDataOutputLine & sDate & COLUMN_DELIMETER
            ' The raw file gets the same timestamp text as the summary row.
            RecordDivider(sDate, aRawExportList)

            ' * Format the MEAS State and RAW data

            If m_ODAExportToFileObj.DoTraceWithState Then
                ' Overload resolution picks the MeasurementState version here and the
                ' NormalizationState version for the NORM section; each appends labelled setting
                ' columns to both lines.
                FormatStateCSV(orefIS.MeasState, sStates, envDataOutputLine)
            End If

            If m_ODAExportToFileObj.DoTraceWithRawData Then
                ' Both ports share one x-axis start and increment from the measurement results, so
                ' row k of each port table is at XStart + k × XIncrement.
                With orefIS.MeasState.MeasurementObj.Results
                    xAxisStart = .XStart
                    xAxisIncr = .XIncrement
                End With

                If fPort1 Then
                    ' The ODAMeasPort overload writes up to five trace columns (CD, GD, Gain, PMD,
                    ' PDL) under a title naming the prefix and port.
                    FormatPortCSV(orefIS.MeasState.MeasurementObj.Results.Port1, xAxisStart, xAxisIncr, "MEAS (Data Relative to Norm)", aRawExportList)
                End If

                If fPort2 Then
                    FormatPortCSV(orefIS.MeasState.MeasurementObj.Results.Port2, xAxisStart, xAxisIncr, "MEAS (Data Relative to Norm)", aRawExportList)
                End If
            End If

            ' ** Format the data. Not including the Normalization raw data for the calibration unit ...no relevance
            If m_ODAExportToFileObj.DoTraceWithEnvironmentalData Then
                ' Each enabled port appends mean, standard deviation, maximum and minimum columns
                ' for every measurement trace that is valid and has at least two points.
                If fPort1 = True Then
                    FormatEnvironmentalAvgs(orefIS.MeasState.MeasurementObj.Results.Port1, "MEAS (Env Stats)", sStates, envDataOutputLine)
                End If
                If fPort2 = True Then
                    FormatEnvironmentalAvgs(orefIS.MeasState.MeasurementObj.Results.Port2, "MEAS (Env Stats)", sStates, envDataOutputLine)
                End If
            End If

            ' ****************************************************************************
            ' Format the NORM state and raw data
            ' ****************************************************************************
            If Not IsNothing(orefIS.NormState) Then
                ' * Format the NORM states and raw data
                If m_ODAExportToFileObj.DoTraceWithState Then
                    ' NORM sections run only when a normalization state exists; their columns
                    ' follow the measurement columns in the same two lines, so the summary row
                    ' stays a single line.
                    FormatStateCSV(orefIS.NormState, sStates, envDataOutputLine)
                End If

                If m_ODAExportToFileObj.DoTraceWithRawData Then
                    ' The NORM tables read their own axis start and increment from the
                    ' normalization results instead of reusing the measurement values above.
                    With orefIS.NormState.NormalizationObj.Results
                        xAxisStart = .XStart
                        xAxisIncr = .XIncrement
                    End With

                    If fPort1 = True Then
                        ' The ODANormPort overload writes only GD and Gain columns.
                        FormatPortCSV(orefIS.NormState.NormalizationObj.Results.Port1, _
                                      xAxisStart, xAxisIncr, "NORM (Raw Data)", aRawExportList)
                    End If

                    If fPort2 = True Then
                        FormatPortCSV(orefIS.NormState.NormalizationObj.Results.Port2, _
                                      xAxisStart, xAxisIncr, "NORM (Raw Data)", aRawExportList)
                    End If
                    ' PDA tables are written for both ports whatever the port mode; each shows "No
                    ' data available" when PDA is disabled or its array is Nothing.
                    FormatPDACSV(orefIS.NormState.NormalizationObj.Results.Port1, "Port 1", aRawExportList)
                    FormatPDACSV(orefIS.NormState.NormalizationObj.Results.Port2, "Port 2", aRawExportList)
                End If

                ' * Format the norm. data.
                If m_ODAExportToFileObj.DoTraceWithEnvironmentalData Then
                    If fPort1Norm = True Then
                        ' The ODANormPort overload summarises only GD and Gain, and only traces
                        ' whose Enabled flag is set.
                        FormatEnvironmentalAvgs(orefIS.NormState.NormalizationObj.Results.Port1, "NORM (Env Stats)", sStates, envDataOutputLine)
                    End If
                End If
                If fPort2Norm = True Then
                    FormatEnvironmentalAvgs(orefIS.NormState.NormalizationObj.Results.Port2, "NORM (Env Stats)", sStates, envDataOutputLine)
                End If
            End If

            '' * Create a filename if needed
            If sNameFile.Length = 0 Or m_ODAExportToFileObj.GenerateTheFilename Then
                ' An empty name or GenerateTheFilename forces a new timestamped name. Because
                ' sNameFile is ByRef, the caller gets back the name that was actually used.
                sNameFile = CreateExportFilename()
            End If
            ' The chosen name is stored on the options object before anything is written.
            Me.m_ODAExportToFileObj.NameFile = sNameFile
            ' Checked before this export writes, so true means the file already held earlier
            ' exports.
            fFileExists = FileExists(Me.m_ODAExportToFileObj.NameFile)

            If Not IsNothing(envDataOutputLine) Then
                ' * Write the header line only for a new file or when the states changed
                If Not fFileExists Or Not String.Compare(sStates, bufferStates) = 0 Then
                    Me.aExportList.Add(sStates)
                End If
                Me.aExportList.Add(envDataOutputLine)
            Else
                Me.aExportList.Add("No Data Available")
            End If
            ' Updated whether or not a header was written, so the next comparison is always
            ' against the latest layout.
            bufferStates = sStates
            ' The two lists are appended separately. The raw file's name is the summary name with
            ' "raw" added, so a generated name ends in .csvraw.
            Me.WriteToFile(sNameFile, Me.aExportList)
            Me.WriteToFile(sNameFile & "raw", Me.aRawExportList)
        Catch paex As ApplicationException
            Throw New ODA_FileIOException(paex.Message)

        Catch ex As Exception
            Throw New ODA_FileIOException(ex.Message)
        End Try

    End Sub

    ''******************************************************************************
    '' Procedure:      FileExists
    '' Description:    Determines if a filename exists in a named path
    '' Arguments:      ByVal filename As String
    '' Returns:        True or False
    '' Calls:          N/A
    ''
    ''******************************************************************************
    Private Function FileExists(ByVal filename As String)
        ' A relative name resolves against the current directory; Exists is false both for a
        ' missing file and for a path naming a directory.
        Dim fi As New IO.FileInfo(filename)

        ' * Return true or false
        If fi.Exists Then
            Return True
        Else
            Return False
        End If
    End Function


    ''******************************************************************************
    '' Procedure:      WriteToFile
    '' Description:    Writes results to a file
    '' Arguments:      ByVal sNameFile As String, ByRef aExportList As ArrayList
    '' Returns:        N/A
    '' Calls:          N/A
    ''
    ''******************************************************************************
    Private Sub WriteToFile(ByVal sNameFile As String, ByRef aExportList As ArrayList)
        Dim sLine As String

        Try
            Dim fs As FileStream
            ' Both branches open in Append mode, which creates the file if missing, so successive
            ' exports accumulate in one file. Only collection mode also restarts the sweep counter
            ' that ExportToFile compares to CollectionFrequency.
            If CBool(m_ODAExportToFileObj.CollectAfterMeasurement) = True Then      ' Ensure new information goes in one file.
                fs = New FileStream(sNameFile, FileMode.Append)
                ' Reset only after the file opens, so a failed open leaves the count reached and
                ' the next sweep tries to write again. ExportToFile calls this twice per export,
                ' so the reset also happens twice.
                m_ODAExportToFileObj.CollectSweepCtr = 0
            Else
                fs = New FileStream(sNameFile, FileMode.Append)                     ' Only have one handle open at a time for the file.
            End If
            ' The writer uses the default UTF-8 encoding. Closing it in Finally also closes the
            ' FileStream, so the handle is released even if a write fails.
            Dim sw As New StreamWriter(fs)
            ' * Write the contents to file
            Try
                For Each sLine In aExportList
                    sw.WriteLine(sLine)
                Next
            Finally
                sw.Close()
            End Try
            fs.Close()
        Catch err As Exception
            ' Line breaks are stripped so the message stays on one line; ExportToFile then wraps
            ' this ApplicationException in an ODA_FileIOException.
            Dim msg As String = err.Message.Replace(Chr(10), "")
            msg = msg.Replace(Chr(13), "")
            Throw New ApplicationException(msg)
        End Try
    End Sub

    ''******************************************************************************
    '' Procedure:      FormatStateCSV
    '' Description:    This routine formats the measurement state object in CSV format.
    '' Arguments:      ByVal theState As MeasurementState,
    ''                 ByRef measLabelsOutputLine As String, ByRef measDataOutputLine As String
    '' Returns:        N/A
    '' Calls:          N/A
    ''
    ''******************************************************************************
    Private Function FormatStateCSV(ByVal theState As MeasurementState, ByRef measLabelsOutputLine As String, ByRef measDataOutputLine As String)
        ' Appends one label to measLabelsOutputLine and its value to measDataOutputLine for each
        ' setting, always in pairs, so the nth label names the nth value. The x-axis values come
        ' from Results and the rest from Settings. Swept dispersion mode adds one final column and
        ' any other mode adds two, so the label line differs between modes. Nothing is appended
        ' when Settings is Nothing.
        Try
            Dim sTitle As String
            sTitle = "MEAS State Settings"
            If Not IsNothing(theState.MeasurementObj.Settings) Then
                With theState.MeasurementObj.Settings
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Start X-Axis" & COLUMN_DELIMETER
                    measDataOutputLine &= theState.MeasurementObj.Results.XStart.ToString & COLUMN_DELIMETER
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Stop X-Axis: " & COLUMN_DELIMETER
                    measDataOutputLine &= theState.MeasurementObj.Results.XStop.ToString & COLUMN_DELIMETER
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Step X-Axis: " & COLUMN_DELIMETER
                    measDataOutputLine &= theState.MeasurementObj.Results.XIncrement.ToString & COLUMN_DELIMETER
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Mod Frequency(Hz): " & COLUMN_DELIMETER
                    measDataOutputLine &= .Resolution.RFModulationFrequency.ToString & COLUMN_DELIMETER

                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "IF Bandwidth (Hz): " & COLUMN_DELIMETER
                    measDataOutputLine &= .Sensitivity.IFBandwidth.ToString & COLUMN_DELIMETER

                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Power Level (dBm): " & COLUMN_DELIMETER
                    measDataOutputLine &= .Sensitivity.RFPower.ToString & COLUMN_DELIMETER

                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "TLS Power Level(dBm): " & COLUMN_DELIMETER
                    measDataOutputLine &= .TLSParams.TLSHighPower.ToString & COLUMN_DELIMETER

                    If .DispersionMode = ODACommon.eDispersionMode.GDCDSwept Then
                        measLabelsOutputLine = measLabelsOutputLine & sTitle & "Trace Points: " & COLUMN_DELIMETER
                        measDataOutputLine &= .Resolution.TracePointsSweptMode.ToString + COLUMN_DELIMETER
                    Else
                        measLabelsOutputLine = measLabelsOutputLine & sTitle & "Step Size: " & COLUMN_DELIMETER
                        measDataOutputLine &= .Resolution.IncrementSteppedMode.ToString & COLUMN_DELIMETER
                        measLabelsOutputLine = measLabelsOutputLine & sTitle & "Samples Per WL (Step): " & COLUMN_DELIMETER
                        measDataOutputLine &= .Sensitivity.SamplesPerWavelengthStep.ToString & COLUMN_DELIMETER
                    End If
                End With
            End If
        Catch err As Exception
            ' A failure here, such as a Nothing Results, Resolution or TLSParams object, is
            ' reported with the method name prefixed to the message.
            Throw New ODA_FileIOException("FormatStateCSV:" & vbNewLine & err.Message)
        End Try
    End Function

    ''******************************************************************************
    '' Procedure:      FormatStateCSV
    '' Description:    This routine formats the normalization state object in CSV format.
    '' Arguments:      ByVal theState As NormalizationState,
    ''                 ByRef measLabelsOutputLine As String, ByRef measDataOutputLine As String
    '' Returns:        N/A
    '' Calls:          N/A
    ''
    ''******************************************************************************
    Private Sub FormatStateCSV(ByVal theState As NormalizationState, ByRef measLabelsOutputLine As String, ByRef measDataOutputLine As String)
        ' Writes the same column pairs as the measurement overload, but reads settings from
        ' MeasSettingsCopy and the axis from the normalization results. A modulator bias column is
        ' added last whenever Results is not Nothing, even when MeasSettingsCopy is Nothing.
        Try
            Dim sTitle As String
            sTitle = "NORM STATE Settings "
            If Not IsNothing(theState.NormalizationObj.MeasSettingsCopy) Then
                With theState.NormalizationObj.MeasSettingsCopy
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Start X-Axis: " & COLUMN_DELIMETER
                    measDataOutputLine &= theState.NormalizationObj.Results.XStart.ToString & COLUMN_DELIMETER
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Stop X-Axis: " & COLUMN_DELIMETER
                    measDataOutputLine &= theState.NormalizationObj.Results.XStop.ToString & COLUMN_DELIMETER
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Step X-Axis: " & COLUMN_DELIMETER
                    measDataOutputLine &= theState.NormalizationObj.Results.XIncrement.ToString & COLUMN_DELIMETER
                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Mod Frequency(Hz): " & COLUMN_DELIMETER
                    measDataOutputLine &= .Resolution.RFModulationFrequency.ToString & COLUMN_DELIMETER

                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "IF Bandwidth(Hz): " & COLUMN_DELIMETER
                    measDataOutputLine &= .Sensitivity.IFBandwidth.ToString & COLUMN_DELIMETER

                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "Power Level(dBm): " & COLUMN_DELIMETER
                    measDataOutputLine &= .Sensitivity.RFPower.ToString & COLUMN_DELIMETER

                    measLabelsOutputLine = measLabelsOutputLine & sTitle & "TLS Power Level(dBm): " & COLUMN_DELIMETER
                    measDataOutputLine &= .TLSParams.TLSHighPower.ToString & COLUMN_DELIMETER

                    If .DispersionMode = ODACommon.eDispersionMode.GDCDSwept Then
                        measLabelsOutputLine = measLabelsOutputLine & sTitle & "Trace Points: " & COLUMN_DELIMETER
                        measDataOutputLine &= .Resolution.TracePointsSweptMode.ToString + COLUMN_DELIMETER
                    Else
                        measLabelsOutputLine = measLabelsOutputLine & sTitle & "Step Size: " & COLUMN_DELIMETER
                        measDataOutputLine &= .Resolution.IncrementSteppedMode.ToString & COLUMN_DELIMETER
                        measLabelsOutputLine = measLabelsOutputLine & sTitle & "Samples Per WL (Step): " & COLUMN_DELIMETER
                        measDataOutputLine &= .Sensitivity.SamplesPerWavelengthStep.ToString & COLUMN_DELIMETER
                    End If
                End With
            End If
            ' * Output Modulator Bias
            If Not IsNothing(theState.NormalizationObj.Results) Then
                measLabelsOutputLine = measLabelsOutputLine & sTitle & "Modulator Bias(V): " & COLUMN_DELIMETER
                ' The value itself comes from ModBiasVoltage; the Results check only decides
                ' whether the column appears.
                measDataOutputLine &= theState.NormalizationObj.ModBiasVoltage.RawDataValue.ToString & COLUMN_DELIMETER
            End If
        Catch err As Exception
            Throw New ODA_FileIOException("FormatStateCSV:" & vbNewLine & err.Message)
        End Try
    End Sub

    ''******************************************************************************
    '' Procedure:      FormatPortCSV
    '' Description:    Formats the port's raw data.
    '' Arguments:      ByVal thePort As ODANormPort, ByVal xAxisStart As Double,
    ''                 ByVal stepSize As Double, ByVal sTitlePrefix As String, 
    ''		           ByRef aExportResultsList As ArrayList
    '' Returns:        N/A
    '' Calls:          N/A
    ''
    ''******************************************************************************
    Private Sub FormatPortCSV(ByVal thePort As ODANormPort, _
                                    ByVal xAxisStart As Double, _
                                    ByVal stepSize As Double, _
                                    ByVal sTitlePrefix As String, _
                                    ByRef aExportResultsList As ArrayList)
        Dim i As Integer
        Dim xValue As Double
        Dim sLine, sTitleLine As String
        Dim upperBoundGD As Integer, upperBoundGain As Integer

        Try
            ' Each table opens with a blank line and a banner naming the prefix and port, so
            ' tables for several ports and states can follow one another in the raw file.
            aExportResultsList.Add("")
            aExportResultsList.Add("========================================")
            aExportResultsList.Add(sTitlePrefix & " - " & thePort.Name)
            aExportResultsList.Add("========================================")

            sLine = ""
            sTitleLine = ""
            i = 0
            upperBoundGD = 0
            upperBoundGain = 0

            ' * Prepare the n-columns for data output. The same n-columns used for the state data is used
            ' here as well.
            If Not IsNothing(thePort.GD.RawData) Then
                ' A trace becomes a column only when its array exists, is non-empty and its first
                ' value is not NaN; later elements are not checked.
                If thePort.GD.RawData.Length > 0 Then
                    If Not Double.IsNaN(thePort.GD.RawData(0)) Then
                        sTitleLine = sTitleLine & _
                                     thePort.GD.Name & COLUMN_DELIMETER
                        ' The upper bound is kept so that rows past the end of a shorter trace can
                        ' be left empty.
                        upperBoundGD = thePort.GD.RawData.GetUpperBound(0)
                    End If
                End If
            End If
            If Not IsNothing(thePort.Gain.RawData) Then
                If thePort.Gain.RawData.Length > 0 Then
                    If Not Double.IsNaN(thePort.Gain.RawData(0)) Then
                        sTitleLine = sTitleLine & _
                            thePort.Gain.Name & COLUMN_DELIMETER
                        upperBoundGain = thePort.Gain.RawData.GetUpperBound(0)
                    End If
                End If
            End If

            ' * Format the trailer for the output
            If sTitleLine.Length > 0 Then
                ' Drops the trailing delimiter and puts the x-axis column first, giving
                ' "X-Axis,<GD name>,<Gain name>" when both traces qualify.
                sTitleLine = sTitleLine.Remove(sTitleLine.Length - 1, 1)
                sTitleLine = "X-Axis" & COLUMN_DELIMETER & sTitleLine
                aExportResultsList.Add(sTitleLine)

                ' * Write the data.
                For i = 0 To thePort.Gain.RawData.GetUpperBound(0)
                    ' * Start building the line
                    sLine = ""

                    ' Rows run over the length of the Gain trace. A column whose trace is shorter
                    ' still gets its delimiter with an empty cell, so later columns stay under
                    ' their headings.
                    If upperBoundGD > 0 Then
                        If i <= upperBoundGD Then
                            sLine = sLine & thePort.GD.RawData(i).ToString()
                        End If
                        sLine = sLine & COLUMN_DELIMETER
                    End If
                    ' * Add the power trace
                    If upperBoundGain > 0 Then
                        If i <= upperBoundGain Then
                            sLine = sLine & thePort.Gain.RawData(i).ToString()
                        End If
                        sLine = sLine & COLUMN_DELIMETER
                    End If
                    If sLine.Length > 0 Then
                        sLine = sLine.Remove(sLine.Length - 1, 1)      ' *Trim off COLUMN_DELIMETER
                        ' The x value is derived from the row index, not stored: with xAxisStart
                        ' 1530 and stepSize 0.5, row 4 gives 1530 + 0.5 × 4 = 1532.
                        xValue = xAxisStart + (stepSize * i)
                        sLine = xValue.ToString & COLUMN_DELIMETER & sLine
                        aExportResultsList.Add(sLine)
                    End If
                Next i
            Else
                ' Written when neither trace qualifies, so the banner is never followed by an
                ' empty section.
                aExportResultsList.Add("No data available")
            End If
            aExportResultsList.Add("")
        Catch err As Exception
            Throw New ODA_FileIOException("FormatResultsCSV:" & vbNewLine & err.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the PDA tables of one normalization port to the raw list: a banner with the PDA name
    ''' and the given port label, then for each PDAArray entry a sub-banner with its modulation
    ''' frequency and a table with one row per element.
    ''' </summary>
    Private Sub FormatPDACSV(ByVal normalSettings As ODANormPort, _
                                    ByVal portnum As String, _
                                    ByRef aExportResultsList As ArrayList)
        Dim i As Integer
        Dim sLine, sTitleLine As String
        Dim j As Integer
        Dim numOfPDAArrayElements As Integer
        Dim numOfPDAElements As Integer

        Try
            sLine = ""
            sTitleLine = ""
            i = 0
            j = 0
            numOfPDAArrayElements = 0
            numOfPDAElements = 0
            aExportResultsList.Add("")
            aExportResultsList.Add("========================================")
            aExportResultsList.Add(normalSettings.PDA.Name & " " & portnum)
            aExportResultsList.Add("========================================")

            ' * Prepare the n-columns for data output. The same n-columns used for the state data is used
            ' here as well.
            If normalSettings.PDA.Enabled = True And Not IsNothing(normalSettings.PDA.PDAArray) Then
                sTitleLine = sTitleLine & _
                             normalSettings.PDA.Name & COLUMN_DELIMETER
                ' This is the upper bound, not the count, so the inclusive loop covers every
                ' entry; an empty array gives -1 and no iterations.
                numOfPDAArrayElements = normalSettings.PDA.PDAArray.GetUpperBound(0)

                sTitleLine = sTitleLine.Remove(sTitleLine.Length - 1, 1)

                For i = 0 To numOfPDAArrayElements
                    aExportResultsList.Add("--------------------------------------------")
                    aExportResultsList.Add("Modulation Frequency: " & normalSettings.PDA.PDAArray(i).ModulationFrequency.ToString)
                    aExportResultsList.Add("--------------------------------------------")
                    aExportResultsList.Add("Reference Level,Loss,Phase,Sigma GD,Sigma Gain")
                    ' Likewise the upper bound of this entry's elements, so each element gets
                    ' exactly one row.
                    numOfPDAElements = normalSettings.PDA.PDAArray(i).PDAElements.GetUpperBound(0)

                    For j = 0 To numOfPDAElements
                        With normalSettings.PDA.PDAArray(i).PDAElements(j)
                            ' Columns follow the heading order: the element index j under
                            ' Reference Level, then Gain under Loss, Phase, SigmaGD and SigmaGain.
                            ' Commas are written literally here, not through COLUMN_DELIMETER.
                            sLine = j.ToString + "," + .Gain.ToString + "," + .Phase.ToString + "," + .SigmaGD.ToString + "," + .SigmaGain.ToString
                            aExportResultsList.Add(sLine)
                        End With
                    Next j

                Next i
            Else
                aExportResultsList.Add("No data available")
            End If
            aExportResultsList.Add("")

        Catch err As Exception
            Throw New ODA_FileIOException("FormatResultsCSV:" & vbNewLine & err.Message)
        End Try
    End Sub


    ''******************************************************************************
    '' Procedure:      FormatPortCSV
    '' Description:    Formats the port's raw data.
    '' Arguments:      ByVal thePort As ODAMeasPort, ByVal xAxisStart As Double,
    ''                 ByVal stepSize As Double, ByVal sTitlePrefix As String, 
    ''		           ByRef aExportResultsList As ArrayList
    '' Returns:        N/A
    '' Calls:          IsRawDataValid
    ''
    ''******************************************************************************
    Private Sub FormatPortCSV(ByVal thePort As ODAMeasPort, _
                                    ByVal xAxisStart As Double, _
                                    ByVal stepSize As Double, _
                                    ByVal sTitlePrefix As String, _
                                    ByRef aExportResultsList As ArrayList)
        Dim i As Integer
        Dim xValue As Double
        Dim sLine, sTitleLine As String
        Dim upperBoundGD As Integer, upperBoundGain As Integer
        Dim upperBoundCD As Integer, upperBoundPMD As Integer, upperBoundPDL As Integer

        Try
            ' Uses the same layout as the ODANormPort overload, but with up to five traces in the
            ' fixed order CD, GD, Gain, PMD, PDL, each included only when IsRawDataValid accepts
            ' it.
            aExportResultsList.Add("")
            aExportResultsList.Add("========================================")
            aExportResultsList.Add(sTitlePrefix & " - " & thePort.Name)
            aExportResultsList.Add("========================================")
            sLine = ""
            sTitleLine = ""
            i = 0
            upperBoundGD = 0
            upperBoundGain = 0
            upperBoundCD = 0
            upperBoundPMD = 0
            upperBoundPDL = 0
            ' * Prepare the n-columns for data output. The same n-columns used for the state data is used
            ' here as well.
            If IsRawDataValid(thePort.CD.RawData) = True Then
                sTitleLine = sTitleLine & thePort.CD.Name & COLUMN_DELIMETER
                upperBoundCD = thePort.CD.RawData.GetUpperBound(0)
            End If
            If IsRawDataValid(thePort.GD.RawData) = True Then
                sTitleLine = sTitleLine & thePort.GD.Name & COLUMN_DELIMETER
                upperBoundGD = thePort.GD.RawData.GetUpperBound(0)
            End If
            If IsRawDataValid(thePort.Gain.RawData) = True Then
                sTitleLine = sTitleLine & thePort.Gain.Name & COLUMN_DELIMETER
                upperBoundGain = thePort.Gain.RawData.GetUpperBound(0)
            End If
            If IsRawDataValid(thePort.PMD.RawData) = True Then
                sTitleLine = sTitleLine & thePort.PMD.Name & COLUMN_DELIMETER
                upperBoundPMD = thePort.PMD.RawData.GetUpperBound(0)
            End If
            If IsRawDataValid(thePort.PDL.RawData) = True Then
                sTitleLine = sTitleLine & thePort.PDL.Name & COLUMN_DELIMETER
                upperBoundPDL = thePort.PDL.RawData.GetUpperBound(0)
            End If
            ' * Format the trailer for the output
            If sTitleLine.Length > 0 Then
                sTitleLine = sTitleLine.Remove(sTitleLine.Length - 1, 1)
                sTitleLine = "X-Axis" & COLUMN_DELIMETER & sTitleLine
                aExportResultsList.Add(sTitleLine)

                ' * Write the data.
                For i = 0 To thePort.Gain.RawData.GetUpperBound(0)

                    sLine = ""

                    ' Rows again follow the Gain trace's length. Each included column contributes
                    ' its value or an empty placeholder plus a delimiter, which keeps the cells
                    ' aligned with the title.
                    If upperBoundCD > 0 Then
                        If i <= upperBoundCD Then
                            ' CD is the first column and sLine is empty at this point, so
                            ' assigning has the same effect as appending.
                            sLine = thePort.CD.RawData(i).ToString()
                        End If
                        sLine = sLine & COLUMN_DELIMETER
                    End If
                    If upperBoundGD > 0 Then
                        If i <= upperBoundGD Then
                            sLine = sLine & thePort.GD.RawData(i).ToString()
                        End If
                        sLine = sLine & COLUMN_DELIMETER
                    End If
                    ' * Add the power trace
                    If upperBoundGain > 0 Then
                        If i <= upperBoundGain Then
                            sLine = sLine & thePort.Gain.RawData(i).ToString()
                        End If
                        sLine = sLine & COLUMN_DELIMETER
                    End If
                    If upperBoundPMD > 0 Then
                        If i <= upperBoundPMD Then
                            sLine = sLine & thePort.PMD.RawData(i).ToString()
                        End If
                        sLine = sLine & COLUMN_DELIMETER
                    End If
                    If upperBoundPDL > 0 Then
                        If i <= upperBoundPDL Then
                            sLine = sLine & thePort.PDL.RawData(i).ToString()
                        End If
                        sLine = sLine & COLUMN_DELIMETER
                    End If
                    If sLine.Length > 0 Then
                        sLine = sLine.Remove(sLine.Length - 1, 1)      ' *Trim off COLUMN_DELIMETER
                        ' Rows are labelled with the derived x value, exactly as in the
                        ' ODANormPort overload.
                        xValue = xAxisStart + (stepSize * i)
                        sLine = xValue.ToString & COLUMN_DELIMETER & sLine
                        aExportResultsList.Add(sLine)
                    End If
                Next i
            Else
                aExportResultsList.Add("No data available")
            End If
            aExportResultsList.Add("")
        Catch err As Exception
            Throw New ODA_FileIOException("FormatResultsCSV:" & vbNewLine & err.Message)
        End Try
    End Sub

    '******************************************************************************
    '' Procedure:      FormatEnvironmentalAvgs
    '' Description:    Environmental computations append to the state data array
    ''
    '' Arguments:      ByVal thePort As ODAMeasPort, 
    ''                 ByVal sTitlePrefix As String,
    ''                 ByRef envLabelsOutputLine As String, ByRef envDataOutputLine As String
    '' Returns:        N/A
    '' Calls:          IsRawDataValid, RawComputation
    ''
    '******************************************************************************
    Private Sub FormatEnvironmentalAvgs(ByVal thePort As ODAMeasPort, _
                                    ByVal sTitlePrefix As String, _
                                    ByRef envLabelsOutputLine As String, ByRef envDataOutputLine As String)

        Dim portName As String

        Try
            ' portName combines the section prefix with the port name, and RawComputation puts it
            ' in front of every statistic label.
            portName = sTitlePrefix & " " & thePort.Name

            If IsNothing(thePort) Then
                Exit Sub
            End If

            ' * GD
            If Not IsNothing(thePort.GD.RawData) And Not IsNothing(thePort.GD) Then
                ' Traces are handled in the order GD, PDL, PMD, Gain. Each one that passes
                ' IsRawDataValid and has at least two points adds four label/value pairs.
                If IsRawDataValid(thePort.GD.RawData) = True Then
                    ' * Compute the raw data points
                    RawComputation(thePort.GD, portName, envLabelsOutputLine, envDataOutputLine)
                End If
            End If

            ' * PDL
            If Not IsNothing(thePort.PDL.RawData) And Not IsNothing(thePort.PDL) Then
                If IsRawDataValid(thePort.PDL.RawData) = True Then
                    ' * Compute the raw data points
                    RawComputation(thePort.PDL, portName, envLabelsOutputLine, envDataOutputLine)
                End If
            End If

            If Not IsNothing(thePort.PMD.RawData) And Not IsNothing(thePort.PMD) Then
                If IsRawDataValid(thePort.PMD.RawData) = True Then
                    ' * Compute the raw data points
                    RawComputation(thePort.PMD, portName, envLabelsOutputLine, envDataOutputLine)
                End If
            End If

            If Not IsNothing(thePort.Gain.RawData) And Not IsNothing(thePort.Gain) Then
                If IsRawDataValid(thePort.Gain.RawData) = True Then
                    ' * Compute the raw data points
                    RawComputation(thePort.Gain, portName, envLabelsOutputLine, envDataOutputLine)
                End If
            End If

        Catch err As Exception
            ' Unlike the state formatters, the wrapped text uses err.ToString, so it carries the
            ' inner exception's type and stack trace as well as its message.
            Throw New ODA_FileIOException("FormatEnvironmentalAvgs:" & vbNewLine & err.ToString)
        End Try

    End Sub

    '******************************************************************************
    '' Procedure:      FormatEnvironmentalAvgs
    '' Description:    Environmental computations append to the state data array
    ''
    '' Arguments:      ByVal thePort As ODANormPort, 
    ''                 ByVal sTitlePrefix As String,
    ''                 ByRef envLabelsOutputLine As String, ByRef envDataOutputLine As String
    '' Returns:        N/A
    '' Calls:          RawComputation
    ''
    '******************************************************************************
    Private Sub FormatEnvironmentalAvgs(ByVal thePort As ODANormPort, _
                                    ByVal sTitlePrefix As String, _
                                    ByRef envLabelsOutputLine As String, ByRef envDataOutputLine As String)

        Dim portName As String

        Try
            ' Only GD and Gain are summarised for normalization ports, and the gate is each
            ' trace's Enabled flag rather than IsRawDataValid; RawComputation still skips arrays
            ' with fewer than two points.
            portName = sTitlePrefix & " " & thePort.Name

            If IsNothing(thePort) Then
                Exit Sub
            End If

            ' * GD
            If Not IsNothing(thePort.GD.RawData) And Not IsNothing(thePort.GD) Then
                If thePort.GD.Enabled = True Then
                    ' * Compute the GD statistics
                    RawComputation(thePort.GD, portName, envLabelsOutputLine, envDataOutputLine)
                End If
            End If

            ' * Gain
            If Not IsNothing(thePort.Gain.RawData) And Not IsNothing(thePort.Gain) Then
                If thePort.Gain.Enabled = True Then
                    ' * Compute the Gain statistics
                    RawComputation(thePort.Gain, portName, envLabelsOutputLine, envDataOutputLine)
                End If
            End If
        Catch err As Exception
            Throw New ODA_FileIOException("FormatEnvironmentalAvgs:" & vbNewLine & err.ToString)
        End Try

    End Sub

    '******************************************************************************
    '' Procedure:      RawComputation
    '' Description:    Compute mean, standard deviation, maximum and minimum of the raw data points.
    ''
    '' Arguments:      ByVal measObj As ODAGenericMeas,
    ''                 ByVal measOriginName As String,
    ''                 ByRef envLabelsOutputLine As String, ByRef envDataOutputLine As String
    '' Returns:        N/A
    '' Calls:          CalcMean, CalcStdDev
    ''
    '******************************************************************************
    Private Function RawComputation(ByVal measObj As ODAGenericMeas, _
                                    ByVal measOriginName As String, _
                                    ByRef envLabelsOutputLine As String, _
                                    ByRef envDataOutputLine As String)

        ' Adds four columns for one trace: mean, population standard deviation, maximum and
        ' minimum. Each label is made of the origin name, the trace name and the statistic, and
        ' each value lands in the same position in the data line.
        Try
            Dim max, min As Double
            Dim avg, stDev As Object
            Dim valueCopy() As Object
            Dim titlestr As String

            titlestr = measOriginName & " " & measObj.Name & " "

            If IsNothing(measObj.RawData) Then
                Exit Function
            End If
            If measObj.RawData.Length <= 0 Then
                Exit Function
            End If
            ' A single-element array has upper bound 0 and stops here as well, so statistics are
            ' only computed over at least two values.
            If (measObj.RawData.GetUpperBound(0)) <= 0 Then
                Exit Function
            End If

            ' * Calculate the average
            Try
                ' Each statistic has its own Try so the message says which one failed; the outer
                ' Catch then wraps that exception again with the RawComputation prefix.
                avg = CalcMean(measObj.RawData)
            Catch err As Exception
                Throw New ODA_FileIOException("RawComputation: Couldn't calculate the mean." & vbNewLine & vbNewLine & err.ToString)
            End Try

            ' * Calculate the standard deviation
            Try
                stDev = CalcStdDev(measObj.RawData)
            Catch err As Exception
                Throw New ODA_FileIOException("RawComputation: Couldn't calculate the standard deviation." & vbNewLine & vbNewLine & err.ToString)
            End Try

            ' * Copy the array and ensure that the values are free to be changed.
            ReDim valueCopy(measObj.RawData.GetUpperBound(0))
            ' Sorting a copy leaves the caller's RawData order untouched; afterwards the last
            ' element is the maximum and the first the minimum. For {3, 1, 2} the copy becomes {1,
            ' 2, 3}, so max is 3 and min is 1.
            Array.Copy(measObj.RawData, valueCopy, measObj.RawData.GetLength(0))
            Array.Sort(valueCopy)
            max = valueCopy.GetValue(valueCopy.GetUpperBound(0))
            min = valueCopy.GetValue(valueCopy.GetLowerBound(0))

            ' Labels and values are appended in the same order; for {3, 1, 2} the values are 2,
            ' about 0.8165, 3 and 1.
            envLabelsOutputLine = envLabelsOutputLine & titlestr & "Mean: " & COLUMN_DELIMETER
            envDataOutputLine &= avg.ToString & COLUMN_DELIMETER
            envLabelsOutputLine = envLabelsOutputLine & titlestr & "Standard Deviation: " & COLUMN_DELIMETER
            envDataOutputLine &= stDev.ToString & COLUMN_DELIMETER
            envLabelsOutputLine = envLabelsOutputLine & titlestr & "Maximum: " & COLUMN_DELIMETER
            envDataOutputLine &= max.ToString & COLUMN_DELIMETER
            envLabelsOutputLine = envLabelsOutputLine & titlestr & "Minimum: " & COLUMN_DELIMETER
            envDataOutputLine &= min.ToString & COLUMN_DELIMETER
        Catch err As Exception
            Throw New ODA_FileIOException("RawComputation:" & vbNewLine & err.ToString)
        End Try

    End Function

    '******************************************************************************
    '' Procedure:      CalcMean
    ''
    '' Description:    Calculate the average for an array.
    '' Arguments:      ByVal Arr() As Double containing the data
    '' Returns:        The average
    '' Calls:          N/A
    ''******************************************************************************
    Private Function CalcMean(ByVal Arr() As Double)
        ' Sums every element and divides by the element count, so {3, 1, 2} gives 6 / 3 = 2.
        Dim idx As Integer
        Dim avg As Double = 0
        Dim sum As Double = 0

        ' An empty array returns 0 instead of the NaN that 0 / 0 would give in Double arithmetic.
        If Arr.GetLength(0) <= 0 Then
            Return 0
        End If

        For idx = Arr.GetLowerBound(0) To Arr.GetUpperBound(0)
            sum = sum + Arr(idx)
        Next

        avg = sum / Arr.GetLength(0)
        Return avg
    End Function

    '******************************************************************************
    '' Procedure:      CalcStdDev
    ''
    '' Description:    Calculates the standard deviation
    '' Arguments:      Arr:  Array of numbers.
    '' Returns:        Double:  The standard deviation.
    '' Calls:          CalcMean
    ''******************************************************************************
    Private Function CalcStdDev(ByVal Arr() As Double)
        ' Computes the population standard deviation, the square root of the mean squared
        ' deviation, dividing by N rather than N - 1. For {3, 1, 2}: the mean is 2, the squared
        ' deviations are 1, 1 and 0, their sum is 2, and sqrt(2 / 3) ≈ 0.8165.
        Dim avg As Double
        Dim idx As Integer
        Dim sum As Double
        Dim stdev As Double

        ' Empty arrays return 0, matching CalcMean.
        If Arr.GetLength(0) <= 0 Then
            Return 0
        End If

        avg = CalcMean(Arr)

        For idx = Arr.GetLowerBound(0) To Arr.GetUpperBound(0)
            sum = sum + Math.Pow(Arr(idx) - avg, 2)
        Next

        stdev = Math.Sqrt(sum / Arr.GetLength(0))
        Return stdev
    End Function

    '******************************************************************************
    '' Procedure:      IsRawDataValid
    '' Description:    Determines if the data contained in each element of the Raw 
    ''		           Data array has really been measured or not.  This implementation 
    ''		           assumes that only the first element in the array can be tested.
    ''		           The method will return True only if the raw data array contains some 
    ''		           measured values and returns False if the array has no elements or it 
    ''		           contains an 'invalid' measurement, such as 'NaN'.
    '' Arguments:      ByVal rawdata() as Double - Array of Raw Data
    '' Returns:        True of False
    '' Calls:          N/A
    ''
    '******************************************************************************
    Private Function IsRawDataValid(ByVal rawdata() As Double) As Boolean
        ' Decides which traces become columns in the measurement port tables and which measurement
        ' traces get statistics.
        Dim retVal As Boolean = False

        If Not IsNothing(rawdata) Then
            If rawdata.Length > 0 Then
                If Not Double.IsNaN(rawdata(0)) Then
                    retVal = True
                End If
            End If
        End If
        Return retVal
    End Function
End Class
