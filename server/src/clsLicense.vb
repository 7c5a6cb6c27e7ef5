''' <summary>
''' The server's licence state. Start hands the keys stored in tbllicenses to the licensing
''' library and takes the capacity it grants; without a capacity the licence is not valid.
''' </summary>
Public Class clsLicense

    Private _Capacity As Double = 0
    Private _LicenseValidUntil As Date = Date.MinValue

    Public Sub Start()
        Dim PPLIB As New ValneRio.Library.Application
        Dim dt As DataTable = Database.GetDataText(Server._DatabaseConnstr, "tbllicenses", "select * from tbllicenses")
        With PPLIB.Licensing
            .ProductCode = ccProductCode
            .ProductName = ccProgramGroupName
            If dt.Rows.Count > 0 Then
                .IPointSchedulersKey = dt.Rows(0).Item("SchedulerKey") & ""
                .IPointPlayersKey = dt.Rows(0).Item("PlayerKey") & ""
                .IPointDataPointKey = dt.Rows(0).Item("DataPointKey") & ""
            End If
            _Capacity = .iPointCapacity
        End With
        If _Capacity > 0 Then
            _LicenseValidUntil = Date.MaxValue
        End If
        LogDebug("Licence capacity: " & _Capacity)
    End Sub

    Public ReadOnly Property Capacity As Double
        Get
            Return _Capacity
        End Get
    End Property

    Public ReadOnly Property LicenseValidUntil As Date
        Get
            Return _LicenseValidUntil
        End Get
    End Property

    Public ReadOnly Property isLicensed As Boolean
        Get
            Return _Capacity > 0 AndAlso _LicenseValidUntil >= Now
        End Get
    End Property

    Public ReadOnly Property IsDemo As Boolean
        Get
            Return Not isLicensed
        End Get
    End Property

End Class
