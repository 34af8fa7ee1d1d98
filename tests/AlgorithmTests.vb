Imports Agilent.RALVITRA.Ag86038x.PostProcessingInterfaces

' Plug-ins that the test loads from a copy of this assembly.
Public Class SliderSmooth
    Implements ISmoothSlider
    ''' <summary>
    ''' Reports Visible as True and the short name "Boxcar". The loader files the plug-in under that
    ''' name in the smooth library.
    ''' </summary>
    Public ReadOnly Property Visible As Boolean Implements ISmooth.Visible
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property ShortName As String Implements ISmooth.ShortName
        Get
            Return "Boxcar"
        End Get
    End Property
End Class

''' <summary>
''' Inherits the "Boxcar" short name, so two visible smooth types share one name. The assertions
''' below expect the library to hold a single Boxcar entry, and that entry must be a SliderSmooth.
''' </summary>
Public Class RepeatedSmooth
    Inherits SliderSmooth
End Class

''' <summary>
''' Reports Visible as False, which is what keeps it out of the smooth library's count of one.
''' </summary>
Public Class HiddenSmooth
    Implements ISmooth
    Public ReadOnly Property Visible As Boolean Implements ISmooth.Visible
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property ShortName As String Implements ISmooth.ShortName
        Get
            Return "Hidden"
        End Get
    End Property
End Class

''' <summary>
''' Implements only the curve-fit interface, so only the CurveFit load picks it up and the smooth
''' load ignores it.
''' </summary>
Public Class PolynomialFit
    Implements ICurveFitPolynomial
    Public ReadOnly Property Visible As Boolean Implements ICurveFit.Visible
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property ShortName As String Implements ICurveFit.ShortName
        Get
            Return "Polynomial"
        End Get
    End Property
End Class

Public Class AlgorithmTests

    <Fact>
    Public Sub LoadAlgoritmSetLoadsEachVisibleAlgorithmOnceByShortName()
        Dim Server As New InstrumentServer(False)
        Dim Plugin As String = TempPath("Algorithms.DLL")
        ' The copy gives the loader a folder holding one DLL whose types are the classes above.
        File.Copy(GetType(SliderSmooth).Assembly.Location, Plugin)
        Dim Folder As String = Path.GetDirectoryName(Plugin)
        Dim Logged As New List(Of String)
        AddHandler Server.NewStatus, Sub(t, s, d, a, e) Logged.Add(s)

        Server.LoadAlgoritmSet(InstrumentServer.eAlgorithmSet.Smooth, Folder)
        Server.LoadAlgoritmSet(InstrumentServer.eAlgorithmSet.CurveFit, Folder)

        Assert.Equal(1, Server.colSmoothLibrary.Count)
        Assert.Equal("SliderSmooth", Server.colSmoothLibrary("Boxcar").GetType().Name)
        Assert.Equal(1, Server.colCurveFitLibrary.Count)
        Assert.True(Server.colCurveFitLibrary.Contains("Polynomial"))
        ' Successful loads of both sets raise no NewStatus at all.
        Assert.Empty(Logged)

        Dim Missing As String = Path.Combine(Folder, "missing")
        ' Loading from a folder that does not exist raises one NewStatus entry naming the folder.
        ' It also leaves the smooth library empty, although it held Boxcar just before.
        Server.LoadAlgoritmSet(InstrumentServer.eAlgorithmSet.Smooth, Missing)
        Assert.Equal({"Error Loading Algorithms from " & Missing}, Logged)
        Assert.Equal(0, Server.colSmoothLibrary.Count)
    End Sub

End Class
