' Stand-in for the CPMotor_DotNET motion library and the CAN master card and CANopen servo drives
' behind it, which can't be had here. Masters and motors are held in memory, and a move reaches
' its target at once. Only the members that PositionControl calls.
Imports System.Collections.Generic

Namespace CPMotor_DotNET
	Public Class CPMotor
		Public Enum MASTERMODULE
			OSAI_100LE
		End Enum

		Public Enum BAUDRATE
			BAUD_10K
			BAUD_20K
			BAUD_50K
			BAUD_125K
			BAUD_250K
			BAUD_500K
			BAUD_800K
			BAUD_1000K
		End Enum

		Public Enum MOTOR_MANUFACTURER
			GENERAL_CIA402
			DELTA_ASDA_A2
			SANYO_R2
			SCHNEIDER_LXM23A
			FESTO_CMMS
		End Enum

		Public Const ERR_MASTER_ALREADY_INITIALIZED As UInt16 = 1
		Public Const ERR_MASTER_NOT_INITIALIZED As UInt16 = 2
		Public Const ERR_MOTOR_NOT_ADDED As UInt16 = 3
		Public Const ERR_MOTOR_NOT_READY As UInt16 = 4

		Private Class Motor
			Public Ready As Boolean
			Public Position As Integer
		End Class

		' The initialized masters by slot, each with its motors by node.
		Private Shared ReadOnly Masters As New Dictionary(Of Byte, Dictionary(Of Byte, Motor))

		' Nodes where no drive answers, so InitMotor fails there. Empty: a drive answers on every node.
		Public Shared ReadOnly SilentNodes As New HashSet(Of Byte)

		Public Shared Function CPMotor_InitMaster(masterModule As MASTERMODULE, slot As Byte, baud As BAUDRATE) As UInt16
			If Masters.ContainsKey(slot) Then Return ERR_MASTER_ALREADY_INITIALIZED
			Masters(slot) = New Dictionary(Of Byte, Motor)
			Return 0
		End Function

		Public Shared Function CPMotor_AddMotor(slot As Byte, node As Byte, group As UInt16, axis As UInt16, manufacturer As MOTOR_MANUFACTURER) As UInt16
			If Not Masters.ContainsKey(slot) Then Return ERR_MASTER_NOT_INITIALIZED
			Masters(slot)(node) = New Motor
			Return 0
		End Function

		Public Shared Function CPMotor_InitMotor(slot As Byte, node As Byte, timeout As UInt16) As UInt16
			Dim m As Motor = Nothing
			Dim rtn As UInt16 = Find(slot, node, m)
			If rtn <> 0 Then Return rtn
			If SilentNodes.Contains(node) Then Return ERR_MOTOR_NOT_READY
			m.Ready = True
			m.Position = 0
			Return 0
		End Function

		Public Shared Function CPMotor_PP_CurrentPosition(slot As Byte, node As Byte, ByRef position As Integer) As UInt16
			Dim m As Motor = Nothing
			Dim rtn As UInt16 = FindReady(slot, node, m)
			If rtn = 0 Then position = m.Position
			Return rtn
		End Function

		Public Shared Function CPMotor_PP_MotionMove(slot As Byte, node As Byte, absolute As Byte, immediate As Byte, target As Integer, velocity As UInt32, acceleration As UInt32, deceleration As UInt32) As UInt16
			Dim m As Motor = Nothing
			Dim rtn As UInt16 = FindReady(slot, node, m)
			If rtn = 0 Then m.Position = target
			Return rtn
		End Function

		Public Shared Function CPMotor_MotionStop(slot As Byte, node As Byte, deceleration As UInt16) As UInt16
			Return FindReady(slot, node, Nothing)
		End Function

		Public Shared Function CPMotor_CloseMotor(slot As Byte, node As Byte) As UInt16
			Dim rtn As UInt16 = Find(slot, node, Nothing)
			If rtn = 0 Then Masters(slot).Remove(node)
			Return rtn
		End Function

		Public Shared Function CPMotor_ShutdownMaster(slot As Byte) As UInt16
			If Not Masters.Remove(slot) Then Return ERR_MASTER_NOT_INITIALIZED
			Return 0
		End Function

		Private Shared Function Find(slot As Byte, node As Byte, ByRef m As Motor) As UInt16
			If Not Masters.ContainsKey(slot) Then Return ERR_MASTER_NOT_INITIALIZED
			If Not Masters(slot).TryGetValue(node, m) Then Return ERR_MOTOR_NOT_ADDED
			Return 0
		End Function

		Private Shared Function FindReady(slot As Byte, node As Byte, ByRef m As Motor) As UInt16
			Dim rtn As UInt16 = Find(slot, node, m)
			If rtn = 0 AndAlso Not m.Ready Then Return ERR_MOTOR_NOT_READY
			Return rtn
		End Function
	End Class
End Namespace
