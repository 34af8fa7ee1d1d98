' Holds one InstrumentServer reference, visible assembly-wide, which stays Nothing until assigned.
Option Strict On
Option Explicit On 

Friend Module modGlobals

    ' client object

    Friend orefIS As InstrumentServer

End Module
