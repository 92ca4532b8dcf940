Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Loads the program's texts as App.MainInternal does behind its vendor check, and reaches the
''' private menus and controls that the program's own handlers use.
''' </summary>
Friend Module Program
    Private Const AnyMember As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private TextsLoaded As Boolean

    ''' <summary>
    ''' Loads the texts once; every test that builds a form or a message calls it first.
    ''' </summary>
    Friend Sub Start()
        If TextsLoaded Then Return
        Using Stream As IO.Stream = GetType(TelviZa.App).Assembly.GetManifestResourceStream("TelviZa.Application.loc")
            TelviZa.App.L.Load(Stream)
        End Using
        TelviZa.App.L.Language = "en"
        TextsLoaded = True
    End Sub

    ''' <summary>
    ''' A field or property of the target (WithEvents fields are properties), private ones included.
    ''' </summary>
    Friend Function Member(ByVal Target As Object, ByVal Name As String) As Object
        Dim T As Type = Target.GetType()
        While T IsNot Nothing
            Dim P As PropertyInfo = T.GetProperty(Name, AnyMember Or BindingFlags.DeclaredOnly)
            If P IsNot Nothing Then Return P.GetValue(Target, Nothing)
            Dim F As FieldInfo = T.GetField(Name, AnyMember Or BindingFlags.DeclaredOnly)
            If F IsNot Nothing Then Return F.GetValue(Target)
            T = T.BaseType
        End While
        Throw New MissingMemberException(Target.GetType().Name, Name)
    End Function

    ''' <summary>
    ''' Calls a method of the target, private ones included.
    ''' </summary>
    Friend Function [Call](ByVal Target As Object, ByVal Name As String, ByVal ParamArray Args As Object()) As Object
        Dim M As MethodInfo = Target.GetType().GetMethods(AnyMember).First(Function(x) x.Name = Name AndAlso x.GetParameters().Length = Args.Length)
        Try
            Return M.Invoke(Target, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Clicks a menu item of the form as the user does.
    ''' </summary>
    Friend Sub Click(ByVal Form As Form, ByVal MenuName As String)
        DirectCast(Member(Form, MenuName), MenuItem).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs Action and answers each modal window it opens with OK, after Fill has set the window
    ''' up (or answered it itself). Returns how many windows were answered.
    ''' </summary>
    Friend Function Answer(ByVal Action As Action, Optional ByVal Fill As Action(Of Form) = Nothing) As Integer
        Dim Count As Integer
        Using T As New Timer With {.Interval = 50}
            AddHandler T.Tick, Sub()
                                   Dim Open As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.DialogResult = DialogResult.None)
                                   If Open Is Nothing Then Return
                                   If Fill IsNot Nothing Then Fill(Open)
                                   If Open.DialogResult = DialogResult.None Then Open.DialogResult = DialogResult.OK
                                   Count += 1
                               End Sub
            T.Start()
            Action()
        End Using
        Return Count
    End Function

    ''' <summary>
    ''' Runs the message loop until the condition holds or the time is up.
    ''' </summary>
    Friend Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Double = 10) As Boolean
        Dim Until As Date = Date.UtcNow.AddSeconds(Seconds)
        While Not Condition() AndAlso Date.UtcNow < Until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return Condition()
    End Function
End Module

''' <summary>
''' Keeps the program's global state (selected device, store, last frame and unit) and puts it back
''' afterwards; each test starts with an empty store.
''' </summary>
Public MustInherit Class AppState
    Implements IDisposable

    Private ReadOnly Device As TelviZa.Devices.Device = TelviZa.App.SelectedDevice
    Private ReadOnly Data As TelviZa.Core.DataStore = TelviZa.App.Data
    Private ReadOnly LastFrame As TelviZa.Devices.Device = TelviZa.App.LastFrame
    Private ReadOnly LastUnit As String = TelviZa.App.LastUnit

    Protected Sub New()
        TelviZa.App.Data = New TelviZa.Core.DataStore()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        TelviZa.App.SelectedDevice = Device
        TelviZa.App.Data = Data
        TelviZa.App.LastFrame = LastFrame
        TelviZa.App.LastUnit = LastUnit
    End Sub
End Class

''' <summary>
''' A MainForm (created, not shown) with the Simulator as the selected device, fed readings the
''' way the connection hands them over.
''' </summary>
Public MustInherit Class SimulatorForm
    Inherits AppState

    Friend ReadOnly Form As TelviZa.UI.MainForm

    Protected Sub New()
        Program.Start()
        TelviZa.App.SelectedDevice = New TelviZa.Devices.Simulator(New Byte() {})
        TelviZa.App.LastFrame = Nothing
        TelviZa.App.LastUnit = "V"
        Form = New TelviZa.UI.MainForm()
        Assert.NotEqual(IntPtr.Zero, Form.Handle)
    End Sub

    Public Overrides Sub Dispose()
        Form.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Hands each value to MainForm as a Simulator reading in volts.
    ''' </summary>
    Friend Sub Feed(ByVal ParamArray Values As Double())
        For Each Value As Double In Values
            Dim Frame As New TelviZa.Devices.Simulator(New Byte() {})
            Frame.Primary.UnitValue = Value
            Program.Call(Form, "Connection_DataReceived", Nothing, New TelviZa.Connection.DataReceivedEventArgs(Frame))
        Next
    End Sub
End Class

''' <summary>
''' A line whose incoming bytes the test hands over itself: connecting does nothing, and each write
''' is kept in Sent as hex bytes.
''' </summary>
Friend NotInheritable Class TestLine
    Inherits TelviZa.Connection.Connection

    Friend ReadOnly Sent As New Collections.Concurrent.BlockingCollection(Of String)

    Friend Sub New(Optional ByVal Form As Form = Nothing)
        MyBase.New(Form)
    End Sub

    Protected Overrides Sub DoConnect(ByVal ConnectionString As String)
    End Sub

    Protected Overrides Sub DoDisconnect()
    End Sub

    Friend Overrides Sub Write(ByVal Data() As Byte)
        Sent.Add(String.Join(" ", Data.Select(Function(b) b.ToString("X2"))))
    End Sub
End Class
