' Holds one schedule task's state in public fields and keeps its predecessor links. AddPredecessor
' builds a Predecessor and stores it in alPreds, or in alEffPreds when bEffective is set. It keeps
' at most one entry per key in each list. Entries are read back from the untyped ArrayLists by
' late-bound member access, so each item must expose sPredKey, lLag and lInWeeks.
Option Explicit On

Public Class TaskMgr
	Public sKey As String = ""
	Public bParent As Boolean = False
	Public sParentKey As String = ""
	''' <summary>
	''' Predecessor objects added through AddPredecessor, unique by sPredKey; alEffPreds follows the
	''' same rule separately.
	''' </summary>
	Public alPreds As New ArrayList
	Public alEffPreds As New ArrayList
	Public alChildren As New ArrayList
	Public bScheduled as Boolean = False
	Public iScheduleOrder as Integer = 0

	Public lTaskKey as Long = 0
	Public sTaskName as String = ""
	Public sTaskID As String = ""
	Public iTaskType as Integer = 2
	Public iTaskConstraint as Integer = 0
	Public iConstraintDayOfTheWeek as Integer = 0
	Public lDuration as Long = 1
	Public sConstraintDate as String = ""
	Public sMaxDate as String = ""
	Public sActStart as String = ""
	Public sActComplete as String = ""
	Public sPlanStart as String = ""
	Public sPlanComplete as String = ""
	Public bWorkAnyDay as Boolean = False
	Public bExcludeFromStatus As Boolean = False
	Public iPercComp as Integer = 0
	Public bPercCompSeparate as Boolean
	Public bPredecessorsComplete as Boolean
	Public sEventStart as String = ""
	Public sEventEnd as String = ""
	Public iTaskStatus As Integer = 1
	Public sScheduleNote As String = ""

	Public iScheduleTask As Integer = 1
	Public iMoneyTask as integer = 1
	Public iTrackBudget As Integer = 0
	Public iProjectOrder As Integer = 0
	Public dDisplayOrder as Double = 0
	Public iTaskLevel as Integer = 0
	Public sBudgetTaskKey as String = ""


	''' <summary>
	''' One link to another task by key, with its lag and the lInWeeks value stored beside it.
	''' </summary>
	Public Class Predecessor
		Public sPredKey As String = ""
		Public lLag As Long
		Public lInWeeks As Long
	End Class

	''' <summary>
	''' Adds a link, or merges it into an existing entry with the same key in the chosen list. The
	''' lists are never cross-checked, so one key may sit in both.
	''' </summary>
	Public Sub AddPredecessor(ByVal sNewPredKey As String, ByVal lNewLag As Long, ByVal lNewInWeeks As Long, Optional ByVal bEffective As Boolean = False)

		Dim lPred As Long
		Dim bFound As Boolean
		Dim objPred As Predecessor
		Dim lCurLag As Long
		Dim lCurInWeeks As Long

		objPred = New Predecessor()
		objPred.sPredKey = sNewPredKey
		objPred.lLag = lNewLag
		objPred.lInWeeks = lNewInWeeks

		If bEffective Then
			If alEffPreds.Count = 0 Then
				alEffPreds.Add(objPred)
			Else
				' Exit For leaves lPred on the matching index, which the update below reuses.
				For lPred = 0 To alEffPreds.Count - 1
					If alEffPreds.Item(CInt(lPred)).sPredKey = sNewPredKey Then
						bFound = True
						Exit For
					End If
				Next lPred

				If bFound Then
					lCurLag = alEffPreds.Item(CInt(lPred)).lLag
					lCurInWeeks = alEffPreds.Item(CInt(lPred)).lInWeeks
                    ' With stored lag 2 and weeks 0, a new lag of 1 and weeks 0 keeps 2. A new lag
                    ' of 1 and weeks 1 overwrites both, so the lag can drop.
                    If lNewLag > lCurLag Or lCurInWeeks <> lNewInWeeks Then
                        alEffPreds.Item(CInt(lPred)).lLag = lNewLag
                        alEffPreds.Item(CInt(lPred)).lInWeeks = lNewInWeeks
                    End If
                Else
					alEffPreds.Add(objPred)
				End If
			End If
		Else
			If alPreds.Count = 0 Then
				alPreds.Add(objPred)
			Else
				' Same merge rule as the effective branch.
				For lPred = 0 To alPreds.Count - 1
					If alPreds.Item(CInt(lPred)).sPredKey = sNewPredKey Then
						bFound = True
						Exit For
					End If
				Next lPred

				If bFound Then
					lCurLag = alPreds.Item(CInt(lPred)).lLag
					lCurInWeeks = alPreds.Item(CInt(lPred)).lInWeeks
                    If lNewLag > lCurLag Or lCurInWeeks <> lNewInWeeks Then
                        alPreds.Item(CInt(lPred)).lLag = lNewLag
                        alPreds.Item(CInt(lPred)).lInWeeks = lNewInWeeks
                    End If
				Else
					alPreds.Add(objPred)
				End If
			End If
		End If

	End Sub


End Class
