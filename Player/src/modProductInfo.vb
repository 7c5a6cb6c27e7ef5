''' <summary>
''' Holds the product's names and event log name as shared strings; ccProgramName begins the tray
''' icon's text.
''' </summary>
Module modProductInfo
    Public ccProgramGroupName As String = "iPoint"
    Public ccProgramFullGroupName As String = "iPoint Enterprise Edition"
    Public ccProgramName As String = "iPoint Player"
    Public ccProgramCompany As String = "ValneRio"
    Public ccEventLogName As String = "player"
End Module
