' Example client. It does the part of an astronomy client program, which creates the driver by
' its ProgId, and of regasm, which calls the driver's registration functions. Commands:
' register, unregister, setup, monitor [seconds].
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ASCOM.Utilities

Module EvriMexClient
    Private Const DriverId As String = "EvriMex.SafetyMonitor"

    <STAThread>
    Function Main(args As String()) As Integer
        ' The first argument picks the command; with no arguments it falls through to the usage
        ' text and exit code 1, while every known command ends with exit code 0.
        Select Case If(args.Length = 0, String.Empty, args(0))
            Case "register"
                ' Both registration and unregistration go through the driver assembly's own marked
                ' functions, and the profile is then read back to show what they left there.
                CallRegistrationFunctions(GetType(ComRegisterFunctionAttribute))
                PrintRegistration()
            Case "unregister"
                CallRegistrationFunctions(GetType(ComUnregisterFunctionAttribute))
                PrintRegistration()
            Case "setup"
                ' CreateObject finds the driver by its ProgId and returns an Object, so
                ' SetupDialog and Dispose are bound at run time.
                Dim driver = CreateObject(DriverId)
                driver.SetupDialog()
                driver.Dispose()
            Case "monitor"
                ' Without a second argument it polls for 20 seconds; an argument that is not a
                ' number makes Integer.Parse throw.
                Monitor(If(args.Length > 1, Integer.Parse(args(1)), 20))
            Case Else
                Console.WriteLine("usage: EvriMexClient register | unregister | setup | monitor [seconds]")
                Return 1
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' As regasm does: each method of the driver assembly marked with the attribute is called
    ''' with the type that holds it.
    ''' </summary>
    Private Sub CallRegistrationFunctions(attribute As Type)
        For Each type In Assembly.Load("EvriMex").GetTypes()
            For Each method In type.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                ' Each matching method is invoked as a static method, with its declaring type as
                ' the one argument.
                If method.IsDefined(attribute, False) Then method.Invoke(Nothing, New Object() {type})
            Next
        Next
    End Sub

    Private Sub PrintRegistration()
        Using profile As New Profile() With {.DeviceType = "SafetyMonitor"}
            ' The description is the default value of the driver's key, and Nothing is the default
            ' here, so an absent key or value reads as not registered.
            Dim description = profile.GetValue(DriverId, String.Empty, String.Empty, Nothing)
            If description Is Nothing Then
                Console.WriteLine("{0}: not registered", DriverId)
            Else
                Console.WriteLine("{0}: registered as SafetyMonitor, ""{1}""", DriverId, description)
            End If
        End Using
    End Sub

    Private Sub Monitor(seconds As Integer)
        Dim driver = CreateObject(DriverId)
        Console.WriteLine("Name: {0}", driver.Name)
        Console.WriteLine("Description: {0}", driver.Description)
        Console.WriteLine("DriverInfo: {0}", driver.DriverInfo)
        Console.WriteLine("DriverVersion: {0}", driver.DriverVersion)
        Console.WriteLine("InterfaceVersion: {0}", driver.InterfaceVersion)

        ' The loop prints one line a second, for example 20 lines for 20 seconds, each with IsSafe
        ' and every DeviceState entry as name=value.
        driver.Connected = True
        For elapsed = 1 To seconds
            Thread.Sleep(1000)
            Dim line = String.Format("IsSafe: {0}", driver.IsSafe)
            For Each entry In driver.DeviceState
                line &= String.Format("  {0}={1}", entry.Name, entry.Value)
            Next
            Console.WriteLine(line)
        Next
        ' Disconnects before disposing, in the same order the setup command uses after its dialog.
        driver.Connected = False
        driver.Dispose()
    End Sub
End Module
