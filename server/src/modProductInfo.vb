''' <summary>
''' Holds shared product and program name strings; ccProgramName and ccEventLogName are passed to
''' WriteToEventLog as the event source and the log name.
''' </summary>
Module modProductInfo

    Public ccProductCode As String = "IP20"
    Public ccProgramGroupName As String = "iPoint"
    Public ccProgramFullGroupName As String = "iPoint Enterprise Edition"
    Public ccProgramName As String = "iPoint Server"

    Public ccProgramCompany As String = "ValneRio"

    Public ccEventLogName As String = "server"

    Public PPLIB As ValneRio.Library.Application
End Module
