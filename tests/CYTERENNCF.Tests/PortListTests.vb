Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The COM port list read from HKLM\Drivers\Active, as the handheld's drivers leave it.
Public Class PortListTests
    Implements IDisposable

    ''' <summary>
    ''' Lists every key the tests create, so the constructor and Dispose remove exactly these.
    ''' </summary>
    Private ReadOnly m_asKeys() As String = {"TestSerial7", "TestUsb3", "TestBt12", "TestNoClass5", "TestNotCom"}

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so every test starts
    ''' from these five entries. Leftovers from an interrupted run are deleted first.
    ''' </summary>
    Public Sub New()
        Using oActive As RegistryKey = Registry.LocalMachine.CreateSubKey("Drivers\Active")
            For Each sName As String In m_asKeys
                oActive.DeleteSubKeyTree(sName, False)
            Next
            AddPort(oActive, "TestSerial7", "COM7:", "Drivers\BuiltIn\Serial")
            AddPort(oActive, "TestUsb3", "COM3:", "Drivers\USB\Serial")
            AddPort(oActive, "TestBt12", "COM12:", "Drivers\BuiltIn\BtSerial")
            AddPort(oActive, "TestNoClass5", "COM5:", "Drivers\Serial")
            ' DSK1: is not a COM port, so it must not be listed.
            AddPort(oActive, "TestNotCom", "DSK1:", "Drivers\BuiltIn\Disk")
        End Using
    End Sub

    ''' <summary>
    ''' Each entry holds the port name with its colon and the driver key path that the class is
    ''' taken from.
    ''' </summary>
    Private Shared Sub AddPort(ByVal oActive As RegistryKey, ByVal sKey As String, ByVal sName As String, ByVal sDriver As String)
        Using oKey As RegistryKey = oActive.CreateSubKey(sKey)
            oKey.SetValue("Name", sName)
            oKey.SetValue("Key", sDriver)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using oActive As RegistryKey = Registry.LocalMachine.CreateSubKey("Drivers\Active")
            For Each sName As String In m_asKeys
                oActive.DeleteSubKeyTree(sName, False)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ListsEveryComPortInOrderWithItsClass()
        Dim oPort As New GNetPlus()
        Assert.Equal(4, oPort.NumOfPorts())
        ' Ports are ordered by number, not by text (3, 5, 7, 12), so COM12 comes after COM7.
        Assert.Equal("COM3", oPort.EnumCommPort(0))
        Assert.Equal(CShort(5), oPort.EnumCommPortNum(1))
        Assert.Equal("COM7", oPort.EnumCommPort(2))
        Assert.Equal("COM12", oPort.EnumCommPort(3))
        ' Index 4 is past the four ports and gives Nothing.
        Assert.Null(oPort.EnumCommPort(4))
        ' CommPortClass takes a port number or name, not an index. Here 3 means COM3, whose driver
        ' path Drivers\USB\Serial gives USB. COM5, under Drivers\Serial, has no class and gives
        ' Nothing.
        Assert.Equal("USB", oPort.CommPortClass(3))
        Assert.Equal("BuiltIn", oPort.CommPortClass("COM7:"))
        Assert.Null(oPort.CommPortClass(5))
    End Sub

    <Fact>
    Public Sub FilterKeepsMatchingClassesAndDropsExcludedOnes()
        Dim oPort As New GNetPlus()
        ' BuiltIn keeps COM7 and COM12, because Drivers\BuiltIn\BtSerial also lies under BuiltIn.
        Assert.Equal(2, oPort.NumOfPorts("BuiltIn;!USB"))
        Assert.Equal("COM7", oPort.EnumCommPort(0, "BuiltIn;!USB"))
        Assert.Equal(CShort(12), oPort.EnumCommPortNum(1, "BuiltIn;!USB"))
        Assert.Equal("USB", oPort.CommPortClass(3))
        ' Each walk from index 0 lists its own filter's ports.
        Assert.Equal(CShort(3), oPort.EnumCommPortNum(0, "!BuiltIn"))
        ' The first port under "!USB" is COM7, not COM5, so the port with no class does not pass
        ' this filter.
        Assert.Equal(CShort(7), oPort.EnumCommPortNum(0, "!USB"))
    End Sub
End Class
