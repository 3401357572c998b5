'One class, since each test points WMI_DATA at its own data file.
Public Class imUSBSecurityTests

    ''' <summary>
    ''' The first test shows the serial read from this USB device id; FixedDisk is a device id that
    ''' the library refuses as not USB.
    ''' </summary>
    Private Const USBDisk As String = "-46216514-ABC0578DEF-0"
    Private Const FixedDisk As String = "IDE-DISK-0"

    'the facts of one drive: logical disk letter on partition and disk diskId with the PNP device id pnp
    Private Shared Function Drive(ByVal letter As String, ByVal diskId As String, ByVal pnp As String) As String
        Dim tab As Char = ControlChars.Tab
        ' Each drive adds four tab-separated facts, linking its logical disk to a partition, the
        ' partition to a disk, and the disk to its id and device id; building the partition and
        ' disk names from diskId keeps several drives in one file apart.
        Return "-46216670" & letter & "-46216697" & tab & "-46216689" & tab & "part" & diskId & vbLf &
            "part" & diskId & tab & "-46216603" & tab & "disk" & diskId & vbLf &
            "disk" & diskId & tab & "-46216609" & tab & diskId & vbLf &
            "disk" & diskId & tab & "-46216632" & tab & pnp & vbLf
    End Function

    Private Shared Sub UseWMI(ByVal ParamArray drives As String())
        ' Each call gets a fresh random file, and ManagementObject rereads the file that WMI_DATA
        ' names at every query, so each test sees only its own drives.
        Dim data As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        File.WriteAllText(data, String.Concat(drives))
        Environment.SetEnvironmentVariable("WMI_DATA", data)
    End Sub

    <Fact>
    Public Sub GetUSBSecurityNumberGivesEachUSBDrivesSerial()
        UseWMI(Drive("E:", "1", USBDisk), Drive("F:", "2", "-46216514-FED8750CBA-0"))
        Dim security As New imUSBSecurity()
        ' A drive letter is accepted with or without a trailing backslash.
        Assert.Equal("ABC0578DEF", security.GetUSBSecurityNumber("E:\"))
        Assert.Equal("FED8750CBA", security.GetUSBSecurityNumber("F:"))
    End Sub

    <Fact>
    Public Sub GetUSBSecurityNumberRefusesADriveThatIsNotUSB()
        UseWMI(Drive("E:", "1", USBDisk), Drive("C:", "0", FixedDisk))
        Dim ex = Assert.Throws(Of ApplicationException)(Function() New imUSBSecurity().GetUSBSecurityNumber("C:"))
        ' The exception message begins with the drive that was refused.
        Assert.StartsWith("C:", ex.Message)
    End Sub

    <Fact>
    Public Sub VerifyUSBRefusesAMadeUpCode()
        UseWMI(Drive("/-46216270", "1", USBDisk))
        Dim validated As Boolean
        ' This code differs from the drive's serial, so validated must come back False even though
        ' the drive is USB.
        Call New imUSBSecurity().VerifyUSB("0000000000", validated, "-46216440")
        Assert.False(validated)
    End Sub

    <Fact>
    Public Sub VerifyUSBRefusesAProgramNotOnUSB()
        UseWMI(Drive("/-46216270", "0", FixedDisk))
        Dim validated As Boolean
        ' With the same drive on a fixed disk, VerifyUSB throws instead of just leaving validated
        ' False.
        Assert.Throws(Of ApplicationException)(Sub() Call New imUSBSecurity().VerifyUSB("0000000000", validated, "-46216440"))
    End Sub

End Class
