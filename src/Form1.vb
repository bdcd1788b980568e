' Drives one motor through the CPMotor library from a Windows form. The user picks slot, baud,
' motor type and id in combo boxes, and the initial button brings the link up in the order
' InitMaster, AddMotor, InitMotor. A scroll bar then commands position moves, while a timer polls
' the actual position. Closing the form undoes the setup in reverse order. Each library call
' returns a UInt16 that is nonzero on error, and the four byte fields carry the current selection
' into every handler.
Imports System.Math
Imports CPMotor_DotNET
Imports CPMotor_DotNET.CPMotor


Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	Private Slot As Byte = 0
	Private Baud As Byte = 5
	Private Type As Byte = 1
	''' <summary>
	''' Id is one-based, while the other three fields equal their combo index directly.
	''' </summary>
	Private Id As Byte = 1

	Public Sub New()
		'
		' The Me.InitializeComponent call is required for Windows Forms designer support.
		'
		Me.InitializeComponent()
	End Sub
	
	'------------------------------------------------------------------------------------------
	Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Me.combo_slot.SelectedIndex = 0
		' Baud holds a combo index that is later cast straight to BAUDRATE, so the combo items
		' must follow the enum order.
		Me.combo_baud.SelectedIndex = 5
		Me.combo_motortype.SelectedIndex = 1
		Me.combo_motorid.SelectedIndex = 0
		
		' Setting SelectedIndex above already fires the change handlers, and these assignments
		' restate the same defaults.
		Slot = 0
		Baud = 5
		Type = 1
		Id = 1
		
	End Sub
	
	Private Sub Form1_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
		Dim rtn As UInt16
		
		' Each teardown step returns on error, so a failure skips every later step.
		rtn = CPMotor_MotionStop(Slot, Id, 300)
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_MotionStop Error " & rtn.ToString())
               Return
           End If
		
		rtn = CPMotor_CloseMotor(Slot, Id)
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_CloseMotor Error " & rtn.ToString())
               Return
           End If
		
		rtn = CPMotor_ShutdownMaster(Slot)
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_ShutdownMaster Error " & rtn.ToString())
               Return
           End If
		
	End Sub

	'------------------------------------------------------------------------------------------------------------------
	Private Sub combo_slot_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combo_slot.SelectedIndexChanged
		Slot = CByte(combo_slot.SelectedIndex)
	End Sub
	
	Private Sub combo_baud_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combo_baud.SelectedIndexChanged
		Baud = CByte(combo_baud.SelectedIndex)
	End Sub
	
	Private Sub combo_motortype_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combo_motortype.SelectedIndexChanged
		Type = CByte(combo_motortype.SelectedIndex)
	End Sub
	
	Private Sub combo_motorid_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combo_motorid.SelectedIndexChanged
		' Index 0 maps to motor id 1.
		Id = CByte(combo_motorid.SelectedIndex+1)
	End Sub

	'------------------------------------------------------------------------------------------------------------------
	Private Sub bar_wpos_ValueChanged(sender As Object, e As EventArgs) Handles bar_wpos.ValueChanged
		Dim rtn As UInt16
		Dim sign_rpos As Integer = 0
		Dim sign_wpos As Integer
		Dim diff As Long
		
		rtn = CPMotor_PP_CurrentPosition(Slot, Id, sign_rpos)
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_PP_CurrentPosition Error " & rtn.ToString())
               Return
           End If
		
		' The bar value scales by 65536, and positive values drop by one: 3 gives 196607, while -2
		' gives -131072.
		If bar_wpos.Value > 0 Then
			sign_wpos = bar_wpos.Value * 65536 -1
		Else
			sign_wpos = bar_wpos.Value * 65536
		End If
		text_wpos.Text = sign_wpos.ToString()
		
		' Widening to Long before subtracting keeps two large Integers of opposite sign from
		' overflowing.
		diff = CLng(sign_wpos) - sign_rpos
		' The three trailing rate arguments scale with the distance to travel. A diff of 65535
		' gives 66, 655 and 66, since CType rounds. A zero move passes zeros.
		rtn = CPMotor_PP_MotionMove(Slot, Id, 1, 1, _
		                sign_wpos, CType( Abs(diff/1000), UInt32), CType( Abs(diff/100), UInt32), CType( Abs(diff/1000), UInt32) )
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_PP_MotionMove Error " & rtn.ToString())
               Return
           End If

	End Sub

	'------------------------------------------------------------------------------------------------------------------
	Private Sub btn_initial_Click(sender As Object, e As EventArgs) Handles btn_initial.Click
		Dim rtn As UInt16
		
		' Init master
		rtn = CPMotor_InitMaster(CPMotor.MASTERMODULE.OSAI_100LE, Slot, CType(Baud, CPMotor.BAUDRATE))
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_InitMaster Error " & rtn.ToString())
               Return
           End If
		
		' On failure the master is shut down, so pressing the button again starts from a clean
		' state.
		rtn = CPMotor_AddMotor(Slot, Id, 1, 200, CType(Type, CPMotor.MOTOR_MANUFACTURER) )
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_AddMotor Error " & rtn.ToString())
               CPMotor_ShutdownMaster(Slot)
               Return
           End If
		
		rtn = CPMotor_InitMotor(Slot, Id, 100)
           If rtn <> 0 Then
               MessageBox.Show("CPMotor_InitMotor Error " & rtn.ToString())
               ' Cleanup runs in reverse order of setup.
               CPMotor_CloseMotor(Slot, Id)
               CPMotor_ShutdownMaster(Slot)
               Return
           End If
		
		MessageBox.Show("AddMotor and InitMotor OK")
		' Selections are locked while the motor is open, and moves and polling start only after a
		' full successful setup.
		btn_initial.Enabled = False
		combo_slot.Enabled = False
		combo_baud.Enabled = False
		combo_motorid.Enabled = False
		combo_motortype.Enabled = False
		bar_wpos.Enabled = True
		timer1.Enabled = True
	End Sub
	
	'------------------------------------------------------------------------------------------------------------------
	Private Sub timer1_Tick(sender As Object, e As EventArgs) Handles timer1.Tick
		Dim sign_rpos As Integer = 0
		Dim rtn As UInt16
		
		rtn = CPMotor_PP_CurrentPosition(Slot, Id, sign_rpos)
           ' Failed reads are skipped silently, so a fault does not raise a message box on every
           ' tick.
           If rtn = 0 Then
			' show position on form1
			text_rpos.Text = sign_rpos.ToString()
			' Reverses the 65536 scaling with rounding, so 98304 shows as 2.
			bar_rpos.Value = CType(sign_rpos/65536, Integer)
		End If
	End Sub
End Class
