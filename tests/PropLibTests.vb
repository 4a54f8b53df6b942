''' <summary>
''' One test a job of PropLib, through the stand-in for Propellent.dll in stubs/. The stand-in holds one
''' state per process and reads the folder "ports" in the current directory, so all tests stay in this
''' one class, which xunit runs one test at a time.
''' </summary>
Public Class PropLibTests
    Implements IDisposable

    Private Const Image As String = "image.binary"

    ''' <summary>
    ''' xunit makes a new instance per test, so each test starts with COM3, COM10 and COM4; only
    ''' COM4 has a version file, holding 1.
    ''' </summary>
    Public Sub New()
        If IO.Directory.Exists("ports") Then IO.Directory.Delete("ports", True)
        IO.Directory.CreateDirectory("ports/COM3")
        IO.Directory.CreateDirectory("ports/COM10")
        IO.Directory.CreateDirectory("ports/COM4")
        IO.File.WriteAllText("ports/COM4/version", "1")
        IO.File.WriteAllBytes(Image, New Byte() {1, 2, 0, 255})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete("ports", True)
        IO.File.Delete(Image)
    End Sub

    <Fact>
    Public Sub ResetLineIsSetAndReadBack()
        Using Loader As New PropLib
            Loader.ResetLine = PropLib.ResetSig.RTS
            Assert.Equal(PropLib.ResetSig.RTS, Loader.ResetLine)
        End Using
    End Sub

    <Fact>
    Public Sub DisposedLibraryIsGatedAgain()
        Dim Loader As New PropLib
        Loader.ResetLine = PropLib.ResetSig.RTS
        Loader.Dispose()
        ' After Dispose the reset line reads back as DTR again, not the RTS set before.
        Assert.Equal(PropLib.ResetSig.DTR, Loader.ResetLine)
        Loader.Download(Image, PropLib.LoadType.EEPROM_RUN)
        ' A download on a disposed library writes no RAM image.
        Assert.False(IO.File.Exists("ports/COM4/ram"))
        Loader.Dispose()
    End Sub

    <Fact>
    Public Sub SearchRulesChooseTheScannedPorts()
        Using Loader As New PropLib
            ' The default scan orders ports by number, not in the order their folders were made.
            Assert.Equal("COM3,COM4,COM10", Loader.GetComPorts(True))
            Loader.SearchSerial = 2
            Loader.SearchSerialMode = "COM 8-11"
            Assert.Equal(2UI, Loader.SearchSerial)
            Assert.Equal("COM 8-11", Loader.SearchSerialMode)
            ' A range yields every port in it, whether or not its folder exists.
            Assert.Equal("COM8,COM9,COM10,COM11", Loader.GetComPorts(True))
            Loader.SearchSerialMode = "COM5 - COM3, 4 and 9"
            ' A falling range counts down, "and" acts as a separator, and the repeated 4 is listed
            ' once.
            Assert.Equal("COM5,COM4,COM3,COM9", Loader.GetComPorts(True))
            Assert.Equal("COM3,COM4,COM10", Loader.GetComPorts(False))
        End Using
    End Sub

    <Fact>
    Public Sub PropVersionFindsTheChipOnAScannedPort()
        Using Loader As New PropLib
            Dim Found As PropLib.PropellerVerson = Loader.GetPropVersion()
            Assert.Equal(4, Found.ComPort)
            Assert.Equal(1, Found.PropVerson)
            Loader.SearchSerial = 2
            ' Rules that leave out COM4 find no chip, and both fields come back -1.
            Loader.SearchSerialMode = "COM3, COM10"
            Found = Loader.GetPropVersion()
            Assert.Equal(-1, Found.ComPort)
            Assert.Equal(-1, Found.PropVerson)
        End Using
    End Sub

    <Theory>
    <InlineData(PropLib.LoadType.RAM, True, False)>
    <InlineData(PropLib.LoadType.EEPROM, False, True)>
    <InlineData(PropLib.LoadType.EEPROM_RUN, True, True)>
    Public Sub DownloadWritesTheImageWhereTheLoadTypeSays(ByVal Mode As PropLib.LoadType, ByVal Ram As Boolean, ByVal Eeprom As Boolean)
        ' The library is disposed before the files are checked.
        Using Loader As New PropLib
            Loader.Download(Image, Mode)
        End Using
        Assert.Equal(Ram, IO.File.Exists("ports/COM4/ram"))
        Assert.Equal(Eeprom, IO.File.Exists("ports/COM4/eeprom"))
        ' Each file that was written must hold the image unchanged.
        For Each Written In New String() {"ports/COM4/ram", "ports/COM4/eeprom"}
            If IO.File.Exists(Written) Then Assert.Equal(New Byte() {1, 2, 0, 255}, IO.File.ReadAllBytes(Written))
        Next
    End Sub

    <Fact>
    Public Sub DownloadOfAMissingFileWritesNothing()
        Using Loader As New PropLib
            Loader.Download("missing.binary", PropLib.LoadType.EEPROM_RUN)
        End Using
        ' Only the version file may remain, so nothing was written for a missing image.
        Assert.Equal(New String() {"ports/COM4/version"}, IO.Directory.GetFiles("ports/COM4"))
    End Sub
End Class
