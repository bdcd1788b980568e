Imports System.Reflection
Imports CPMotor_DotNET.CPMotor
Imports Xunit

' Drives Form1 as the program makes it, through its controls, and reads the motor back through the
' stand-in's own calls.
Public Class Form1Tests
	Implements IDisposable

	''' <summary>
	''' Reaches the form's non-public instance members, which is how the tests reach its controls,
	''' its fields and the application's startup members.
	''' </summary>
	Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
	Private ReadOnly Form As Form

	Public Sub New()
		' Builds the form through the program's own startup path: OnCreateMainForm sets MainForm,
		' which is read back and shown.
		Dim app As Object = Activator.CreateInstance(GetType(PositionControl.Form1).Assembly.GetType("PositionControl.My.MyApplication"))
		app.GetType().GetMethod("OnCreateMainForm", Hidden).Invoke(app, Nothing)
		Form = DirectCast(app.GetType().GetProperty("MainForm", Hidden).GetValue(app), Form)
		Form.Show()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' A form that a test has already closed is skipped. Otherwise, any box shown while closing
		' is dismissed so it can't block the test.
		If Not Form.IsDisposed Then MessageOf(AddressOf Form.Close)
		' Masters and SilentNodes are shared state, so slots 0 to 8 are shut down and the silent
		' nodes cleared to keep tests apart. A slot that was never set up just returns an error
		' code, which is ignored here.
		For slot As Byte = 0 To 8
			CPMotor_ShutdownMaster(slot)
		Next
		SilentNodes.Clear()
	End Sub

	Private Function Ctl(Of T)(name As String) As T
		' A wrong name leaves GetProperty returning Nothing, so the test fails with a null
		' reference instead of an assertion.
		Return DirectCast(Form.GetType().GetProperty(name, Hidden).GetValue(Form), T)
	End Function

	Private Function Field(name As String) As Integer
		Return CInt(Form.GetType().GetField(name, Hidden).GetValue(Form))
	End Function

	' Runs the action, closing the message box it shows; returns that box's text, or Nothing.
	Private Shared Function MessageOf(action As Action) As String
		Dim text As String = Nothing
		' The WinForms timer ticks on the UI thread while the box's modal loop runs, so the
		' handler can copy the box's text and close it, letting action return.
		Using watch As New Timer With {.Interval = 20}
			AddHandler watch.Tick, Sub()
				For Each f As Form In Application.OpenForms
					If f.GetType().Name = "MessageBoxForm" Then
						text = CStr(f.GetType().GetField("msgbox_text", Hidden).GetValue(f))
						f.Close()
						Exit For
					End If
				Next
			End Sub
			watch.Start()
			action()
		End Using
		Return text
	End Function

	Private Function Initial() As String
		' On success the box reads "AddMotor and InitMotor OK".
		Return MessageOf(AddressOf Ctl(Of Button)("btn_initial").PerformClick)
	End Function

	Private Function Position(slot As Byte, node As Byte) As Integer
		Dim pos As Integer
		' Asserts that the read itself succeeded, so a missing motor fails here rather than giving
		' 0.
		Assert.Equal(0US, CPMotor_PP_CurrentPosition(slot, node, pos))
		Return pos
	End Function

	' Pumps the form's events for the given time.
	Private Shared Sub Pump(ms As Integer)
		Dim until As Date = Date.Now.AddMilliseconds(ms)
		While Date.Now < until
			Application.DoEvents()
			' Sleeping between DoEvents calls lets the form's timers tick during the wait.
			Threading.Thread.Sleep(10)
		End While
	End Sub

	<Fact>
	Public Sub Start_ShowsTheDefaults()
		Assert.Equal("Position Control", Form.Text)
		Assert.Equal("Slot 0", Ctl(Of ComboBox)("combo_slot").Text.Trim())
		Assert.Equal("500 kbps", Ctl(Of ComboBox)("combo_baud").Text.Trim())
		Assert.Equal("Delta ASDA-A2 Motor", Ctl(Of ComboBox)("combo_motortype").Text)
		Assert.Equal("001", Ctl(Of ComboBox)("combo_motorid").Text)
		For Each name As String In {"bar_wpos", "bar_rpos"}
			Assert.Equal(0, Ctl(Of TrackBar)(name).Value)
			Assert.False(Ctl(Of TrackBar)(name).Enabled)
		Next
		Assert.Equal("0", Ctl(Of TextBox)("text_wpos").Text)
		Assert.Equal("0", Ctl(Of TextBox)("text_rpos").Text)
	End Sub

	<Fact>
	Public Sub ChosenConnection_IsUsedByInitialAndLaterCalls()
		' The form stores the slot, baud and type indexes as they are, but stores the motor id as
		' 10 for index 9.
		Ctl(Of ComboBox)("combo_slot").SelectedIndex = 3
		Ctl(Of ComboBox)("combo_baud").SelectedIndex = 2
		Ctl(Of ComboBox)("combo_motortype").SelectedIndex = 4
		Ctl(Of ComboBox)("combo_motorid").SelectedIndex = 9
		Assert.Equal("AddMotor and InitMotor OK", Initial())
		Assert.Equal({3, 2, 4, 10}, {Field("Slot"), Field("Baud"), Field("Type"), Field("Id")})
		Ctl(Of TrackBar)("bar_wpos").Value = 2
		' Bar value 2 must move motor 10 on slot 3 to 131071, which shows that moves use the
		' stored choice.
		Assert.Equal(131071, Position(3, 10))
		Assert.Null(MessageOf(AddressOf Form.Close))
		Assert.Equal(ERR_MASTER_NOT_INITIALIZED, CPMotor_PP_CurrentPosition(3, 10, 0))
	End Sub

	<Fact>
	Public Sub Initial_InitializesTheMotorAndLocksTheChoice()
		Assert.Equal("AddMotor and InitMotor OK", Initial())
		Assert.Equal(0, Position(0, 1))
		For Each name As String In {"btn_initial", "combo_slot", "combo_baud", "combo_motortype", "combo_motorid"}
			Assert.False(Ctl(Of Control)(name).Enabled, name)
		Next
		Assert.True(Ctl(Of TrackBar)("bar_wpos").Enabled)
		Assert.True(Ctl(Of Timer)("timer1").Enabled)
	End Sub

	<Fact>
	Public Sub Initial_WhenACallFails_ShowsTheErrorAndLocksNothing_AndCanBeRetried()
		' A master already on slot 0 makes the form's InitMaster fail, so no motor is added and
		' nothing is locked.
		CPMotor_InitMaster(MASTERMODULE.OSAI_100LE, 0, BAUDRATE.BAUD_500K)
		Assert.Equal("CPMotor_InitMaster Error " & ERR_MASTER_ALREADY_INITIALIZED, Initial())
		Assert.Equal(ERR_MOTOR_NOT_ADDED, CPMotor_PP_CurrentPosition(0, 1, 0))
		Assert.True(Ctl(Of Button)("btn_initial").Enabled)
		Assert.True(Ctl(Of ComboBox)("combo_slot").Enabled)
		Assert.False(Ctl(Of TrackBar)("bar_wpos").Enabled)
		Assert.False(Ctl(Of Timer)("timer1").Enabled)

		CPMotor_ShutdownMaster(0)
		' A silent node 1 makes InitMotor fail next. Clearing it lets the third try succeed.
		SilentNodes.Add(1)
		Assert.Equal("CPMotor_InitMotor Error " & ERR_MOTOR_NOT_READY, Initial())
		Assert.True(Ctl(Of Button)("btn_initial").Enabled)
		SilentNodes.Clear()
		Assert.Equal("AddMotor and InitMotor OK", Initial())
	End Sub

	<Fact>
	Public Sub Move_ShowsTheScaledTargetAndMovesTheMotor()
		Initial()
		Dim bar As TrackBar = Ctl(Of TrackBar)("bar_wpos")
		' Each pair is a bar value and the expected text and position: 1 gives 65535, and 0 gives
		' 0.
		For Each c In {({1, 65535}), ({0, 0})}
			bar.Value = c(0)
			Assert.Equal(c(1).ToString(), Ctl(Of TextBox)("text_wpos").Text)
			Assert.Equal(c(1), Position(0, 1))
		Next
	End Sub

	<Fact>
	Public Sub Move_FromOneEndToTheOtherInOneStep()
		Initial()
		Dim bar As TrackBar = Ctl(Of TrackBar)("bar_wpos")
		bar.Value = bar.Maximum
		' Jumping from the maximum straight to the minimum must still land at Integer.MinValue.
		bar.Value = bar.Minimum
		Assert.Equal("-2147483648", Ctl(Of TextBox)("text_wpos").Text)
		Assert.Equal(Integer.MinValue, Position(0, 1))
	End Sub

	<Fact>
	Public Sub Readout_ShowsWhereTheMotorIs_AndAFailedReadChangesNothing()
		Initial()
		Ctl(Of TrackBar)("bar_wpos").Value = 100
		' Lets the readout copy the motor's position, 6553599 for bar value 100, into text_rpos
		' and bar_rpos.
		Pump(300)
		Assert.Equal("6553599", Ctl(Of TextBox)("text_rpos").Text)
		Assert.Equal(100, Ctl(Of TrackBar)("bar_rpos").Value)

		' Once the motor is removed, every read fails, and the readout must keep its last values
		' without showing a box.
		CPMotor_CloseMotor(0, 1)
		Assert.Null(MessageOf(Sub() Pump(300)))
		Assert.Equal("6553599", Ctl(Of TextBox)("text_rpos").Text)
		Assert.Equal(100, Ctl(Of TrackBar)("bar_rpos").Value)
	End Sub

	<Fact>
	Public Sub Close_StopsAndClosesTheMotorAndShutsTheMasterDown()
		Initial()
		Assert.Null(MessageOf(AddressOf Form.Close))
		Assert.Equal(ERR_MASTER_NOT_INITIALIZED, CPMotor_PP_CurrentPosition(0, 1, 0))
	End Sub

	<Fact>
	Public Sub Close_BeforeInitial_ShowsTheFirstErrorAndSkipsTheRest()
		CPMotor_InitMaster(MASTERMODULE.OSAI_100LE, 0, BAUDRATE.BAUD_500K)
		' With no motor added, closing stops at MotionStop and shows its code. The master is left
		' up, so InitMaster then reports it already initialized.
		Assert.Equal("CPMotor_MotionStop Error " & ERR_MOTOR_NOT_ADDED, MessageOf(AddressOf Form.Close))
		Assert.Equal(ERR_MASTER_ALREADY_INITIALIZED, CPMotor_InitMaster(MASTERMODULE.OSAI_100LE, 0, BAUDRATE.BAUD_500K))
	End Sub
End Class
