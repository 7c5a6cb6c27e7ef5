''' <summary>
''' Holds process-wide product settings: the form reads the program names and the service name, and
''' logging builds its log folder from the company and program names.
''' </summary>
Module modProductInfo
    Public PPLIB As ValneRio.Library.Application
    Public ccProductCode As String = "IP20"
    Public ccProgramGroupName As String = "iPoint"
    Public ccProgramName As String = "iPoint Enterprise Edition"
    Public ccProgramCompany As String = "ValneRio"
    Public ccEventLogName As String = "server"
    Public ccServiceName As String = "iPointServer"
End Module
