Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

Public Class LorbeNixTests
    Private Const Csp As String = "HKLM\Software\Selravio\CSP\"
    Private Const ScRemove As String = "HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\scremoveoption"

    Public Sub New()
        Assert.NotNull(Home)
    End Sub

    ' The sources of Remove_Action: Winlogon, CSP and the key that StandardHive names.
    Private Shared Sub SetRemoveAction(Winlogon As String, CspValue As String, Optional Hive As String = "", Optional HiveValue As String = "")
        servicehelper.RegWrite(ScRemove, Winlogon, servicehelper.BitHives.bit64)
        servicehelper.RegWrite(Csp & "RemoveAction", CspValue)
        servicehelper.RegWrite("HKLM\Software\Selravio\RKK\StandardHive", Hive)
        If Hive <> "" Then servicehelper.RegWrite(Hive & "\RemoveAction", HiveValue)
    End Sub

    <Fact> Public Sub RemoveAction_MaximumOfSourcesInRange()
        SetRemoveAction("", "")
        Assert.Equal(0, servicehelper.Remove_Action)
        SetRemoveAction("2", "")
        Assert.Equal(2, servicehelper.Remove_Action)
        Assert.Equal("2", servicehelper.RegRead(Csp & "RemoveAction"))
        SetRemoveAction("1", "4")
        Assert.Equal(4, servicehelper.Remove_Action)
        SetRemoveAction("", "9")
        Assert.Equal(1, servicehelper.Remove_Action)
        SetRemoveAction("", "", "HKLM\Software\Selravio\Std", "3")
        Assert.Equal(3, servicehelper.Remove_Action)
    End Sub

    <Fact> Public Sub RemoveActionLostReader_DefaultsToZeroAndTakesMaximum()
        SetRemoveAction("", "1")
        servicehelper.RegWrite(Csp & "LostReader", "")
        Assert.Equal(1, servicehelper.Remove_Action_LostReader)
        Assert.Equal("0", servicehelper.RegRead(Csp & "LostReader"))
        servicehelper.RegWrite(Csp & "LostReader", "5")
        Assert.Equal(5, servicehelper.Remove_Action_LostReader)
    End Sub

    <Fact> Public Sub Registry_RoundTripStringAndDword()
        Assert.True(servicehelper.RegWrite("HKLM\Software\Selravio\Tests\Text", "a b"))
        Assert.Equal("a b", servicehelper.RegRead("HKLM\Software\Selravio\Tests\Text"))
        Assert.True(servicehelper.RegWrite("HKCU\Software\LorbeNixTests\Number", 42))
        Assert.Equal("42", servicehelper.RegRead("HKCU\Software\LorbeNixTests\Number"))
        Assert.Equal(RegistryValueKind.DWord, Registry.CurrentUser.OpenSubKey("Software\LorbeNixTests").GetValueKind("Number"))
    End Sub

    <Fact> Public Sub OtherCredentialProviders_DisabledForCardLogonAndEnabledAgain()
        Const Disabled As String = "HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\{6f45dc1e-5384-457a-bc13-2cd81b0d28ed}\Disabled"
        servicehelper.RegWrite(Csp & "CP", "1")
        servicehelper.RegWrite(Csp & "DisableCP", "")
        servicehelper.DisableOtherCredentialProvider()
        Assert.Equal("1", servicehelper.RegRead(Disabled, servicehelper.BitHives.bit64))
        servicehelper.RegWrite(Csp & "DisableCP", "1")
        servicehelper.DisableOtherCredentialProvider()
        Assert.True(servicehelper.RegRead(Disabled, servicehelper.BitHives.bit64) = "")
    End Sub

    <Fact> Public Sub ReaderState_HasTheWindowsRecordSize()
        ' Two pointers, three Integers and the 36-byte ATR.
        Assert.Equal(2 * IntPtr.Size + 48, Runtime.InteropServices.Marshal.SizeOf(GetType(SCARD_READERSTATE)))
    End Sub

    <Fact> Public Sub MyStack_AddOverwriteGetRemove()
        Dim s As New MyStack
        Assert.Equal("", s.GetByID("user"))
        s("User") = "1"
        s.AddToStack("user:2:3")
        s("a:b") = "x:y"
        Assert.Equal("2:3", s.GetByID("USER"))
        Assert.Equal("x:y", s.GetByID("a:b"))
        ' A bare key deletes its entry.
        s.AddToStack("user")
        Assert.Equal("", Trim(s.GetByID("user")))
        s.AddToStack("k:v")
        s.RemoveFromStack("k")
        Assert.Equal("", Trim(s.GetByID("k")))
    End Sub

    <Fact> Public Sub OOPCache_ValuesPerSession()
        OOPCache.StopActionSub(3) = "true"
        OOPCache.ActionSub(3) = "yes"
        OOPCache.MaxTime(3) = "true"
        OOPCache.AskCardToBePutBackStartSeconds2012(3) = 123456789012L
        Assert.Equal({"true", "yes", "true"}, {OOPCache.StopActionSub(3), OOPCache.ActionSub(3), OOPCache.MaxTime(3)})
        Assert.Equal({"", "", ""}, {OOPCache.StopActionSub(33), OOPCache.ActionSub(33), OOPCache.MaxTime(33)})
        Assert.Equal(123456789012L, OOPCache.AskCardToBePutBackStartSeconds2012(3))
        OOPCache.ExitLooper = True
        Assert.True(OOPCache.ExitLooper)
        OOPCache.ExitLooper = False
        Assert.False(OOPCache.ExitLooper)
    End Sub

    <Fact> Public Sub Ini_ReadWriteDelete()
        Dim f As String = IO.Path.GetTempFileName()
        Try
            Assert.Equal("d", inihandler.ReadValue("s", "k", "d", f & ".missing"))
            IO.File.WriteAllLines(f, {"[Sec]", "a = hello", "[Other]", "b=2"})
            Assert.Equal("hello", inihandler.ReadValue("sec", "A", "d", f))
            Assert.Equal("he", inihandler.ReadValue("Sec", "a", "d", f, 3))
            Assert.Equal("d", inihandler.ReadValue("Sec", "b", "d", f))
            inihandler.WriteValue("SEC", "b", "1", f)
            inihandler.WriteValue("Other", "B", "3", f)
            inihandler.WriteValue("New", "c", "4", f)
            inihandler.DeleteKey("sec", "a", f)
            Assert.Equal({"[Sec]", "b=1", "[Other]", "B=3", "[New]", "c=4"}, IO.File.ReadAllLines(f))
        Finally
            IO.File.Delete(f)
        End Try
    End Sub

    <Fact> Public Sub German_TranslatesKnownTexts()
        Assert.Equal("Bildschirm wird gesperrt", german.TranslateIt("Locking Screen"))
        Assert.Equal("Achtung!", german.TranslateIt("Attention!"))
        Assert.Equal("Something else", german.TranslateIt("Something else"))
    End Sub

    <Fact> Public Sub LogOff_OtherCodeEndsRunningAction()
        OOPCache.ActionSub(5) = "true"
        OOPCache.StopActionSub(5) = ""
        Call New LogOffClass({"5", "9"}).run()
        Assert.Equal({"true", ""}, {OOPCache.StopActionSub(5), OOPCache.ActionSub(5)})
        OOPCache.ActionSub(-1) = "true"
        OOPCache.ActionSub(0) = "true"
        Call New LogOffClass({"x", "9"}).run()
        Assert.Equal({"true", "true"}, {OOPCache.ActionSub(-1), OOPCache.ActionSub(0)})
    End Sub

    <Fact> Public Sub WorkerThread130_DrainsCommandQueue()
        Dim ini As String = servicehelper.CredentialServiceIni
        Try
            IO.File.WriteAllLines(ini, {"[global]", "command=say hello", "commandlock=1", "[other]", "x=1"})
            Call New WorkerThread(130).run()
            Assert.Equal({"[global]", "[other]", "x=1"}, IO.File.ReadAllLines(ini))
            Assert.Contains("Doing Job Command: say hello in Thread:", EventLogText())
        Finally
            IO.File.Delete(ini)
        End Try
    End Sub

    Private Class Service
        Inherits SelravioCPM
        Public Sub Start()
            OnStart(Nothing)
        End Sub
        Public Sub Halt()
            OnStop()
        End Sub
    End Class

    <Fact> Public Sub Service_StartsServesPipeAndStops()
        SetRemoveAction("", "1")
        Dim cpm As New Service
        cpm.Start()
        Try
            Assert.True(WaitFor(Function() EventLogText().Contains("Starting Card Monitor: 1")))

            ' The pipe: the shared store, then the card-removal action and its cancelling.
            Dim value As String = "a:b" & vbCrLf & "c"
            Assert.Equal("", PipeClient.Main("add:PipeKey:" & value))
            Assert.Equal(value, PipeClient.Main("get:PipeKey"))
            Assert.Equal(value, OOPCache.Value("PipeKey"))
            PipeClient.Main("remove:PipeKey")
            Assert.Equal("", PipeClient.Main("get:PipeKey"))
            OOPCache.ActionSub(7) = ""
            OOPCache.StopActionSub(7) = ""
            PipeClient.Main("doaction:7")
            Assert.True(WaitFor(Function() OOPCache.ActionSub(7) = "false"))
            ' Case 1 asked for ServiceClient.exe, which is missing.
            Assert.Contains("Could not find", EventLogText())
            PipeClient.Main("stopaction:8")
            Assert.Equal("true", OOPCache.StopActionSub(8))
        Finally
            cpm.Halt()
        End Try
        ' The stop: the monitor has ended and the pipe is closed.
        Assert.Contains("Stopping Card Monitor", EventLogText())
        Dim monitor = GetType(SelravioCPM).GetField("MonitorThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cpm)
        Assert.False(monitor.IsAlive)
        Assert.Null(PipeClient.Main("get:CardLogon"))
    End Sub
End Class
