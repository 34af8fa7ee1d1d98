Namespace Global.Agilent.RALVITRA.Ag86038x.PostProcessingInterfaces

    ' The algorithm plug-ins implement these. InstrumentServer.LoadAlgoritmSet matches them by
    ' full name and reads Visible and ShortName.
    Public Interface ISmooth
        ReadOnly Property Visible() As Boolean
        ReadOnly Property ShortName() As String
    End Interface

    Public Interface ISmoothSlider
        Inherits ISmooth
    End Interface

    Public Interface ICurveFit
        ReadOnly Property Visible() As Boolean
        ReadOnly Property ShortName() As String
    End Interface

    Public Interface ICurveFitPolynomial
        Inherits ICurveFit
    End Interface

End Namespace
