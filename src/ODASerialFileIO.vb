Imports Agilent.RALVITRA.Ag86038x.Engine
Imports System.Runtime.Serialization.Formatters.Binary

<Serializable()> _
Public Class ODASerialFileIO

    Dim mvarNameFile As String

    'flag for generating a filename
    Dim mvarGenerateTheFilename As Boolean = False

    ''' <summary>
    ''' Reused across calls: SaveBinaryMeas refills its measurement, normalization and UI parts
    ''' before each save, and RecallBinaryMeas replaces it with the object read from the file.
    ''' </summary>
    Dim oTheState As New CompleteState
    ''' <summary>
    ''' One formatter serves both saving and recalling, and its binder is consulted when
    ''' RecallBinaryMeas reads a file back in.
    ''' </summary>
    Dim Serializer As New Runtime.Serialization.Formatters.Binary.BinaryFormatter() With {.Binder = New StateTypesBinder()}


    Property NameFile() As String
        Get
            Return Me.mvarNameFile
        End Get
        Set(ByVal Value As String)
            Me.mvarNameFile = Value
        End Set
    End Property
    Property GenerateTheFilename() As Boolean
        Get
            Return mvarGenerateTheFilename
        End Get
        Set(ByVal Value As Boolean)
            mvarGenerateTheFilename = Value

        End Set
    End Property

    Function CreateBinaryFilename()
        ' The name is a two-digit year, abbreviated month name, two-digit day, an underscore and
        ' 24-hour hours, minutes and seconds; since it only resolves to the second, two generated
        ' saves in the same second get the same name.
        Dim sName As String = Format(Now, "yyMMMdd") + Format(Now, "_HHmmss")
        Return sName
    End Function

    ''' <summary>
    ''' sNameFile is ByRef so the caller receives any generated name; when GenerateTheFilename is
    ''' set it replaces even a supplied name, and ".oda" is appended only to generated names.
    ''' </summary>
    Public Sub SaveBinaryMeas(Optional ByRef sNameFile As String = "")

        ' These copies happen outside the Try, so a failure here reaches the caller unwrapped.
        oTheState.MeasurementObj.MeasurementObj = orefIS.MeasState.MeasurementObj
        oTheState.NormalizationObj.NormalizationObj = orefIS.NormState.NormalizationObj
        oTheState.MeasurementObj.UIState = orefIS.MeasState.UIState

        Try

            ' Create empty file.  If one with same name already exists
            ' we'll overwrite it (no error or warning!!!!)

            If sNameFile.Length = 0 Or mvarGenerateTheFilename Then
                sNameFile = CreateBinaryFilename()
                sNameFile = sNameFile + ".oda"
            End If

            Me.mvarNameFile = sNameFile
            AttemptBinarySave(sNameFile, oTheState)

        Catch oexception As Exception
            Dim OriginalStatusMessage As String = oexception.Message
            ' Line feeds and carriage returns are stripped so the message is a single line; the
            ' original exception stays attached as InnerException.
            Dim ReformattedMessage As String = OriginalStatusMessage.Replace(Chr(10), "").Replace(Chr(13), "")
            Throw New ApplicationException(ReformattedMessage, oexception)
        End Try
    End Sub

    Public Function AttemptBinarySave(ByVal FileName As String, ByVal oTheState As CompleteState) As Boolean

        ' Serializing into memory first gives the exact byte count for the disk-space check, so
        ' the target file is neither created nor truncated when space is short.
        Dim oMemoryStream As New System.IO.MemoryStream
        Serializer.Serialize(oMemoryStream, oTheState)
        oMemoryStream.Flush()

        If (ODASystem.CheckForFreeSpace(FileName, oMemoryStream.Length)) Then

            Console.WriteLine("Proceed with save")

            ' FileMode.Create truncates an existing file of the same name before the buffered
            ' bytes are written.
            Dim oFileStream As New System.IO.FileStream(FileName, System.IO.FileMode.Create)
            Try
                oMemoryStream.WriteTo(oFileStream)

                oFileStream.Flush()
            Finally
                oMemoryStream.Close()
                oFileStream.Close()
            End Try

        Else

            Throw New ApplicationException("Insufficient Disk Space")

        End If

    End Function


    Public Sub RecallBinaryMeas(ByVal sNameFile As String, Optional ByVal bPreserveNormalization As Boolean = False)

        Dim fp As System.IO.FileStream = Nothing

        Try
            ' Read-only access is enough here, since the file is only deserialized.
            fp = New System.IO.FileStream(sNameFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            ' CType throws if the file's root object is not a CompleteState, and that is reported
            ' through the Recall Failed path below.
            oTheState = CType(Serializer.Deserialize(fp), CompleteState)
            ' With bPreserveNormalization set, the current normalization is kept and only the
            ' measurement state comes from the file.
            If bPreserveNormalization = False Then
                orefIS.NormState = oTheState.NormalizationObj
            End If
            orefIS.MeasState = oTheState.MeasurementObj

            'update the references
            '===============================================
            orefIS.oMeasEngine.UpdateReferences(orefIS.MeasState.MeasurementObj, orefIS.NormState.NormalizationObj)

        Catch oexception As Exception
            ' Any failure in opening, reading or applying the file is rethrown as
            ' ODA_FileIOException carrying only the original message, not the exception itself.
            Throw New ODA_FileIOException("Recall Failed:" + vbNewLine + oexception.Message)
        Finally
            ' fp stays Nothing when opening the file throws, so there is nothing to close.
            If fp IsNot Nothing Then
                fp.Close()
            End If
        End Try


    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A state file holds only this library's own types. Any other type that a file names is
    ''' refused before an object of it is made.
    ''' </summary>
    Private Class StateTypesBinder
        Inherits Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' The assemblyName argument is ignored: typeName is looked up only in the assembly that
        ''' defines CompleteState, and Assembly.GetType returns Nothing for anything not found
        ''' there.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim oType As Type = GetType(CompleteState).Assembly.GetType(typeName)
            If oType Is Nothing Then
                Throw New Runtime.Serialization.SerializationException("Not a state file type: " & typeName)
            End If
            Return oType
        End Function
    End Class

End Class
