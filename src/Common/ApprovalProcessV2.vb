Imports System.Web.HttpContext
Imports ITHit.WebDAV.Client
Imports Newtonsoft
Imports Aspose
Imports nsoftware.IPWorks
Imports System.Net.Mime.MediaTypeNames
Imports System.Text.RegularExpressions
Imports EWSoftware.PDI.Data
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Net.Mail
Imports log4net
Imports Google.GData.Apps
Imports EWSoftware.PDI
Imports System.DirectoryServices.SearchResultCollection
Imports System.Data.SqlDbType
Imports nsoftware.IPWorksSSL
Namespace Common
''' <summary>
''' Later calls read fields set by earlier ones (mlApprovalStepKey, Steps, CurrentStep, NextStep,
''' msEntity, ApprovalMoveStatus), so the order of calls on one instance matters.
''' </summary>
Public Class ApprovalProcessV2
    Private d As New DAL
    Private u As New Utilities
    Public Users As DataView
    Public NotifyList As DataView
    Public NextUsers As DataView
    Public Steps As DataView
    Public CurrentUser, NextUser As DataRowView
    Public CurrentStep, NextStep As DataRow
    Public ApprovalMoveStatus As MoveStatus

    Private mbFromRoot As Boolean

    Private msSubject As String
    Private msBody As String
    Private msFromEmail As String

    Private msApprovalMessage As String = ""
    Private msNotifyMessage As String = ""

    Private msEntity As String
    Private mlEntityKey As Long
    Private miCurrentAction As Short
    Private msEmailDirectory As String
    Private msEmailPage As String

    'setEntityPosition
    Private moS As DBSession

    Private msRoundKeys As String

    ''' <summary>
    ''' These values are stored in the Action column. Filters and checks here match 1 (approve) and
    ''' 2 (reject) as literals.
    ''' </summary>
    Public Enum ActionType
        Approve = 1
        Reject = 2
        Skip = 3
    End Enum

    ''' <summary>
    ''' Returned to callers, and passed as MoveStatus in notify links.
    ''' </summary>
    Public Enum MoveStatus
        SameStep = 1
        NewStep = 2
        Complete = 3
        Cancelled = 4
        Restart = 5
        Reject = 6
        SameStep_Paused = 7
    End Enum

    Public Enum NotifyStatus
        NoErrors = 0
        NoApprovers = 1
    End Enum

    Property FromRoot() As Boolean
        Get
            Return mbFromRoot
        End Get
        Set(ByVal Value As Boolean)
            mbFromRoot = Value
        End Set
    End Property

    Property ApprovalMessage() As String
        Get
            Return msApprovalMessage
        End Get
        Set(ByVal Value As String)
            msApprovalMessage = Value
        End Set
    End Property

    Property NotifyMessage() As String
        Get
            Return msNotifyMessage
        End Get
        Set(ByVal Value As String)
            msNotifyMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' These strings go into email links as MessageType. Send, invite and comment each pick their
    ''' own page; every other type uses the approve page.
    ''' </summary>
    Public Const MESSAGETYPE_CANCEL As String = "cancel"
    Public Const MESSAGETYPE_APPROVE As String = "approve"
    Public Const MESSAGETYPE_REJECT As String = "reject"
    Public Const MESSAGETYPE_COMPLETE As String = "complete"
    Public Const MESSAGETYPE_NEW_STEP As String = "newStep"
    Public Const MESSAGETYPE_SEND As String = "send"
    Public Const MESSAGETYPE_INVITE As String = "invite"
    Public Const MESSAGETYPE_COMMENT As String = "comment"

    ReadOnly Property ErrorCount() As Long
        Get
            Return u.ErrorCount
        End Get
    End Property

    ReadOnly Property Errors() As String
        Get
            Return u.ErrorGetHTML
        End Get
    End Property

    Public Sub Delete(ByVal Entity As String, ByVal EntityKey As String)
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.ExecNonQuery("sptApprovalStepDeleteAll")
    End Sub

    ''' <summary>
    ''' Any failure returns False with no error recorded.
    ''' </summary>
    Public Function Cancel(ByVal Entity As String, ByVal EntityKey As Long) As Boolean
        Try
            d.RemoveParameters()
            d.AddParameter("@Entity", Entity)
            d.AddParameter("@EntityKey", EntityKey)
            d.ExecNonQuery("sptApprovalStepCancelAll")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private mlApprovalStepKey As Long
    ''' <summary>
    ''' Returns -1 when the entity has no steps at all.
    ''' </summary>
    Function GetApprovalStepKey(ByVal EntityKey As Long, Optional ByVal Entity As String = "tReviewRound") As Long
        GetCurrentStep(EntityKey, Entity)
        Return mlApprovalStepKey
    End Function

    ''' <summary>
    ''' Loads the entity's active step into CurrentStep, its users into Users and its notify list
    ''' into NotifyList. Returns False when the entity has no steps or none is active.
    ''' </summary>
    Function GetCurrentStep(ByVal EntityKey As Long, Optional ByVal Entity As String = "tReviewRound") As Boolean

        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        Steps = d.ExecuteDataView("sptApprovalStepGetActive")

        If d.Populated Then
            ' The active step is the first row with ActiveStep = 1.
            Steps.RowFilter = "ActiveStep = 1"
            If Steps.Count = 0 Then
                Return False
            Else
                CurrentStep = Steps(0).Row
                mlApprovalStepKey = CurrentStep("ApprovalStepKey")
                d.RemoveParameters()
                d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
                ' The notify list call that follows adds no parameters of its own and relies on
                ' @ApprovalStepKey still being set from this call, so keep the two calls together.
                Users = d.ExecuteDataView("sptApprovalStepUserGetList")

                'Load list of users to be notified
                NotifyList = d.ExecuteDataView("sptApprovalStepNotifyUserGetList")

                Return True
            End If
        Else
            ' mlApprovalStepKey becomes -1 only when nothing came back. When steps exist but none
            ' is active, it keeps the key from an earlier call on this instance (0 on a new one),
            ' and GetApprovalStepKey returns that key.
            mlApprovalStepKey = -1
            Return False
        End If
    End Function

    Public Function ProcessComplete(ByVal Entity As String, ByVal EntityKey As Long) As Boolean
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.ExecNonQuery("sptApprovalStepCompleteStatus")

        Return u.DBBool(d.ReturnValue)

    End Function

    ''' <summary>
    ''' Initilizes all of the users based on their custom formula for WRR, moves them to the due date column
    ''' so that we don't need to do calculations over and over.
    ''' The dates on this delivereable is based on the current date.
    ''' </summary>
    ''' <returns>True</returns>
    ''' <remarks>This function should only be used on a deliverable redesign that converts from Version 1 to Version 2 approvals.</remarks>
    Function initProcess(ByVal Entity As String, ByVal EntityKey As String, ByVal sessionUserKey As Long) As Boolean
        'First we will update the current SQL VLC to ensure that the version column is current.
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.ExecNonQuery("sptApprovalStepPlatInit")
        'This function should only be run once.
        'Select the current approval step
        Dim dvStep As DataView
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        Dim drApprovalStep As DataRow = d.ExecuteDataRow("sptApprovalStepGetKey")

        d.RemoveParameters()
        d.AddParameter("@ApprovalStepKey", drApprovalStep("ApprovalStepKey"))
        dvStep = d.ExecuteDataView("sptApprovalStepUserGetList")
        'Loop through each of these users and assign the WRR to the current date
        dvStep.RowFilter = "ActiveUser=1"
        ' The due date call takes nothing from the user row, so every active user gets the same
        ' date. EntityKey is converted to Long for that call, so it must be numeric.
        For Each drvUser As DataRowView In dvStep
            'get a USERS working due date.
            Dim drDueDate As Date = getReviewStepUserDueDate(EntityKey, u.OverrideBlank(drApprovalStep("CompanyKey"), 0, ""), sessionUserKey)
            Dim sSQL As String = ""
            'We want to set this as an absolute date so everyone that gets contacted on the same day will see the same due date.
            If u.OverrideBlank(drDueDate).Length > 0 Then
                ' ISNULL keeps a due date that is already set, so running this again fills only
                ' blank dates and moves none.
                sSQL = "UPDATE tApprovalStepUser SET DueDate = ISNULL(DueDate, @DueDate) WHERE ApprovalStepUserKey = @ApprovalStepUserKey"
            End If
            If sSQL.Length > 0 Then
                'Set all of the users to their current due date
                d.RemoveParameters()
                d.AddParameter("@DueDate", drDueDate.ToString)
                d.AddParameter("@ApprovalStepUserKey", drvUser("ApprovalStepUserKey"))
                d.ExecNonQuery(CommandType.Text, sSQL, False)
            End If
        Next

        'Finally ensure that the reminder status is also set (in case the step is currently active)
        SetReminder(0, EntityKey)

        Return True
    End Function

    ''' <summary>
    ''' Records one user's approve, reject or skip on the round's active step, then routes to the
    ''' next user or step. The result is also kept in ApprovalMoveStatus. UserKey is the acting
    ''' user; sessionUserKey is passed on as the calendar user when a new step is set up.
    ''' </summary>
    Function Approve(ByVal RoundKey As Long, ByVal Action As ActionType, ByVal Comments As String, ByVal Subject As String, ByVal sessionUserKey As Long, Optional ByVal UserKey As Long = 0, Optional ByVal FullName As String = "", Optional ByVal WithChanges As Short = 0) As MoveStatus
        ' No active step returns SameStep without adding an error, so a caller cannot tell it from
        ' a normal same-step move.
        If Not GetCurrentStep(RoundKey) Then Return MoveStatus.SameStep

        Me.msSubject = Subject
        Me.msRoundKeys = RoundKey

        Dim bFound As Boolean

        Dim f As New Functions
        Try
            d.RemoveParameters()
            d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)

            ' Steps is reloaded here with the full step list. SetupNextStep later replaces this
            ' filter to find the step after the current one, so Steps has to remain this list.
            Steps = d.ExecuteDataView("sptApprovalStepGetList")
            Steps.RowFilter = "ApprovalStepKey = " & mlApprovalStepKey
            ' The current step is not in the list; nothing has been written yet.
            If Steps.Count = 0 Then
                'The Current Step key was not found in the steps that can be accessed by this user
                u.ErrorAdd("The current step was not found in the approval process")
                Me.ApprovalMoveStatus = MoveStatus.Cancelled
                Return MoveStatus.Cancelled
            End If
            ' Company and project for due dates come from the current step's round.
            Dim roundDetail As DataRow = f.GetRoundStepDetail(mlApprovalStepKey)

            'Set the current step
            CurrentStep = Steps(0).Row
            msEntity = CurrentStep("Entity")
            mlEntityKey = CurrentStep("EntityKey")


            Users = GetUsers()

            ' The rejection is written first and the users reloaded, so the checks below see it.
            If Action = ActionType.Reject Then
                'Remove parameters and mark the user as completed with an action of reject
                d.RemoveParameters()
                d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
                d.AddParameter("@UserKey", UserKey)
                d.AddParameter("@Comments", Comments)
                d.AddParameter("@DateCompleted", Now.ToUniversalTime())
                d.AddParameter("@Action", ActionType.Reject)
                d.ExecNonQuery("sptApprovalStepReject")

                'Load the users, again
                Users = GetUsers()

                ' AllApprove leaves the Users view filtered to CompletedUser = 0.
                If CurrentStep("AllApprove") = 1 Then AllApprove(Users, sessionUserKey)

                ' After AllApprove, Users stays filtered to CompletedUser = 0, so Users.Count
                ' counts only pending users. This block therefore runs only while someone on the
                ' step has not acted. With routing on, a rejection still hands the step to the
                ' next user in DisplayOrder.
                If CurrentStep("EnableRouting") = 1 And CurrentStep("AllApprove") = 1 And Users.Count > 0 Then
                    'We need to see who is next.
                    Users = GetUsers()
                    Dim iNextAction As Short = CurrentStep("Action")
                    Dim sNextSubject As String = CurrentStep("Subject")

                    'If the Current Step
                    If CurrentStep("EnableRouting") = 1 Then
                        Users.RowFilter = "AssignedUserKey = " & UserKey
                        If Users.Count = 0 Then
                            'the user was not found on this step
                            u.ErrorAdd("The assigned user was not found on this step")
                        Else
                            'Assume that we will have a user
                            CurrentUser = Users(0)
                            'Load the next user
                            Users.RowFilter = "DisplayOrder > " & CurrentUser("DisplayOrder")
                            If Users.Count = 0 Then
                                'We need to advance to another step
                                SetupNextStep(sessionUserKey)
                            Else
                                ' As on the approve path, Users(0) is taken as the next user in
                                ' line, which relies on the procedure's row order.
                                NextUser = Users(0)
                                ' EntityKey 0 makes the due date come from the current step's
                                ' settings, counted from this time tomorrow.
                                Dim dtDueDate = getReviewStepUserDueDate(EntityKey:=0, companyKey:=u.OverrideBlank(roundDetail("CompanyKey"), 0, ""), userKey:=UserKey, currentProjectKey:=u.OverrideBlank(roundDetail("ProjectKey"), 0, ""), currentApprovalStepKey:=Me.mlApprovalStepKey, addAday:=True)
                                d.RemoveParameters()
                                d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
                                d.AddParameter("@UserKey", CurrentUser("AssignedUserKey"))
                                d.AddParameter("@NextUserKey", NextUser("AssignedUserKey"))
                                d.AddParameter("@Comments", Comments)
                                d.AddParameter("@DateActivated", Now.ToUniversalTime)
                                d.AddParameter("@DueDate", dtDueDate.ToString)
                                ' The due date goes to the procedure as culture-formatted text
                                ' from Date.ToString, while DateActivated is a UTC Date.
                                d.ExecNonQuery("sptApprovalStepUserSetNext")

                                'Set the reminder date
                                SetReminder(mlApprovalStepKey)

                                Me.ApprovalMoveStatus = MoveStatus.SameStep
                                Return ApprovalMoveStatus
                            End If
                        End If
                    Else
                        If CurrentStep("AllApprove") = 1 Then
                            'Check to see if all users have approved
                            AllApprove(Users, sessionUserKey)
                        Else
                            'Not all users must approve
                            If Action <> ActionType.Skip Then
                                'Check to see if anyone has already moved this to the next step
                                Users.RowFilter = "CompletedUser = 1"
                                If Users.Count > 0 Then
                                    SetupNextStep(sessionUserKey)
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                If Action = ActionType.Skip Then
                    'The Skip action is to skip the user and pick up with the next user
                    bFound = False
                    ' bFound records that someone on the step has already completed, which lets
                    ' the last pending routed user skip.
                    Users.RowFilter = "CompletedUser = 1"
                    If Users.Count > 0 Then
                        'Deliverable has already been complete
                        bFound = True
                    End If

                    Users.RowFilter = "CompletedUser = 0"
                    ' With more than one user still pending, the skip always goes through.
                    If Users.Count > 1 Then
                        ProcessSkipUser(UserKey)
                    Else
                        'Check to see if the step is all required to accept
                        If CurrentStep("AllApprove") = 1 Then
                            'There is only one user left and they are trying to skip
                            If CurrentStep("EnableRouting") = 0 Then
                                ProcessSkipUser(UserKey)
                            Else
                                'Look for another user that has performed an action
                                Users.RowFilter = "CompletedUser = 0 And Action IS NOT NULL"
                                ' At most one user is pending here, so the skip goes through when
                                ' bFound is set.
                                If Users.Count > 1 Or bFound Then
                                    ProcessSkipUser(UserKey)
                                Else
                                    'This is the last person left in the approval process and they want to skip
                                    u.ErrorAdd("There has to be at least one approver on a step.")
                                    Me.ApprovalMoveStatus = MoveStatus.Cancelled
                                    Return ApprovalMoveStatus
                                End If
                            End If
                        Else
                            'Not all user need to approve
                            Users.RowFilter = "CompletedUser = 1 And Action = 1"
                            ' Without AllApprove, the last pending user may skip only after
                            ' someone has approved (Action = 1), so this path cannot leave the
                            ' step without an approval.
                            If Users.Count > 0 Then
                                ProcessSkipUser(UserKey)
                            Else
                                u.ErrorAdd("There has to be at least one approver on a step.")
                                Me.ApprovalMoveStatus = MoveStatus.Cancelled
                                Return ApprovalMoveStatus
                            End If
                        End If
                    End If

                Else
                    'Remove parameters and mark the user as completed with an action of approve
                    d.RemoveParameters()
                    d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
                    d.AddParameter("@UserKey", UserKey)
                    d.AddParameter("@Comments", Comments)
                    d.AddParameter("@DateCompleted", Now.ToUniversalTime())
                    d.AddParameter("@WithChanges", WithChanges)
                    ' Any action other than Reject or Skip is recorded as an approval.
                    d.ExecNonQuery("sptApprovalStepUserApprove")

                End If


                'Load the users, again
                Users = GetUsers()

                'Create a convience object
                Dim iAction As Short = CurrentStep("Action")
                Dim sSubject As String = CurrentStep("Subject")

                'Determine if we should route to the next user in the sequence
                '---------------------------------------------------------------
                If CurrentStep("EnableRouting") = 1 Then
                    Users.RowFilter = "AssignedUserKey = " & UserKey
                    If Users.Count = 0 Then
                        'the user was not found on this step
                        u.ErrorAdd("The assigned user was not found on this step")
                    Else
                        'Assume that we will have a user
                        CurrentUser = Users(0)
                        'Load the next user
                        Users.RowFilter = "DisplayOrder > " & CurrentUser("DisplayOrder")
                        If Users.Count = 0 Then
                            ' At the end of a routed all-approve step, any user with Action = 2
                            ' turns the result into Reject instead of advancing.
                            If CurrentStep("EnableRouting") = 1 And CurrentStep("AllApprove") = 1 Then
                                Dim users1 As DataView = GetUsers()
                                'We need to check to see if there is anyone that has failed to approve.
                                Dim userFound As Boolean = False

                                For Each drvUser As DataRowView In users1
                                    If drvUser("Action") = 2 Then
                                        userFound = True
                                    End If
                                Next

                                'Determine if there was a failure
                                If Not userFound Then
                                    'We need to advance to another step
                                    SetupNextStep(sessionUserKey)
                                Else
                                    ApprovalMoveStatus = MoveStatus.Reject
                                End If
                            Else
                                'We need to advance to another step
                                SetupNextStep(sessionUserKey)
                            End If
                            'End of users
                        Else
                            ' With no Sort set, Users(0) is the first row the procedure returned
                            ' after the current user's DisplayOrder, so the next user in line is
                            ' assumed to come first.
                            NextUser = Users(0)

                            ' EntityKey 0 makes the due date come from the current step's
                            ' DaysToApprove and stored DueDate, counted from this time tomorrow.
                            ' If the step has a DueDate, no count is made and that date is only
                            ' moved to a working day.
                            Dim dtDueDate = getReviewStepUserDueDate(EntityKey:=0, companyKey:=u.OverrideBlank(roundDetail("CompanyKey"), 0, ""), userKey:=sessionUserKey, currentProjectKey:=u.OverrideBlank(roundDetail("ProjectKey"), 0, ""), currentApprovalStepKey:=Me.mlApprovalStepKey, addAday:=True)

                            'There is a step in the user list that indicates who is next, update
                            d.RemoveParameters()
                            d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
                            d.AddParameter("@UserKey", CurrentUser("AssignedUserKey"))
                            d.AddParameter("@NextUserKey", NextUser("AssignedUserKey"))
                            d.AddParameter("@Comments", Comments)
                            d.AddParameter("@DateActivated", Now.ToUniversalTime)
                            d.AddParameter("@DueDate", dtDueDate.ToString)
                            d.ExecNonQuery("sptApprovalStepUserSetNext")

                            'Set the reminder date
                            SetReminder(mlApprovalStepKey)

                            'Indicate to the user who may or may not have a due date
                            ApprovalMoveStatus = MoveStatus.SameStep
                            Return ApprovalMoveStatus

                        End If

                        'End of find next user
                    End If
                Else
                    'We are on the last step. Move to the next execute trigger step
                    If CurrentStep("AllApprove") = 1 Then
                        'Check to see if all users have approved
                        AllApprove(Users, sessionUserKey)
                    Else
                        'Not all users must approve
                        If Action <> ActionType.Skip Then

                            'Check to see if anyone has already moved this to the next step
                            Users.RowFilter = "CompletedUser = 1"
                            If Users.Count > 0 Then
                                SetupNextStep(sessionUserKey)
                            End If
                        End If
                    End If
                End If
            End If

            ' Any error recorded above turns the result into Cancelled. Writes already made in
            ' this call (approve, reject, skip, next-user or next-step setup) stay in place. When
            ' no branch set ApprovalMoveStatus, the value left from an earlier call on this
            ' instance is returned, or 0 on a new instance.
            If u.ErrorCount = 0 Then Return ApprovalMoveStatus
            Me.ApprovalMoveStatus = MoveStatus.Cancelled
            Return Me.ApprovalMoveStatus
        Catch x As Exception
            ' Any exception becomes an error entry and Cancelled; it is not rethrown.
            u.ErrorAdd(x.Message)
            Me.ApprovalMoveStatus = MoveStatus.Cancelled
            Return Me.ApprovalMoveStatus
        End Try

    End Function

    Private Function GetUsers() As DataView

        'Load the users associated with this step
        d.RemoveParameters()
        d.AddParameter("@ApprovalStepKey", Me.mlApprovalStepKey)
        Return d.ExecuteDataView("sptApprovalStepUserGetList")

    End Function

    ''' <summary>
    ''' Acts only once every user on the step has completed. Then a single stored rejection sends
    ''' the step back through sptApprovalStepRejectUpdate with status Reject; otherwise the process
    ''' moves to the next step. While users are still pending it does nothing and leaves the status
    ''' as it was.
    ''' </summary>
    Private Sub AllApprove(ByVal Users As DataView, ByVal UserKey As Long)
        'Check to see if all users have approved
        Users.RowFilter = "CompletedUser = 0"
        If Users.Count = 0 Then
            'All of the users have approved
            '-------------------------------
            'Next we need to see if there were any failures. 
            'If there were, we need to fall back to the user that selected reject
            d.RemoveParameters()
            d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
            Dim dvRejected As DataView = d.ExecuteDataView("sptApprovalStepUserGetRejected")
            If dvRejected.Table.Rows.Count > 0 Then
                'Step was rejected. Remove all complete aspects of the step
                'Remove the the initial rejection user
                d.RemoveParameters()
                d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
                d.ExecNonQuery("sptApprovalStepRejectUpdate")
                'Return the reject state
                Me.ApprovalMoveStatus = MoveStatus.Reject
            Else
                'No users left, move to the next step
                SetupNextStep(UserKey)
            End If
        End If


    End Sub


    Private Sub ProcessSkipUser(ByVal UserKey As Long)

        'Remove parameters and mark the user as completed with an action of skip
        d.RemoveParameters()
        d.AddParameter("@ApprovalStepKey", mlApprovalStepKey)
        d.AddParameter("@UserKey", UserKey)
        ' DateCompleted is today's local date as text with no time, whereas approve and reject
        ' store the UTC time.
        d.AddParameter("@DateCompleted", Now.ToShortDateString)
        d.ExecNonQuery("sptApprovalStepUserSkip")

    End Sub


    ''' <summary>
    ''' Moves from CurrentStep to the first step in Steps with a higher DisplayOrder. Returns True
    ''' only when that step was made active (NewStep); False covers Complete and both paused
    ''' outcomes. UserKey is used only as the due-date calendar user.
    ''' </summary>
    Function SetupNextStep(ByVal UserKey As Long) As Boolean

        Dim f As New Functions
        'Setting up the next step returns true if all of the steps are complete
        Dim lCurrentKey As Long
        lCurrentKey = CurrentStep("ApprovalStepKey")
        u.logDebug("Current Key " & lCurrentKey)

        u.logDebug("Steps:")
        For Each dr As DataRowView In Steps
            u.logDebug(dr("Subject") & " \ " & dr("DisplayOrder") & " \ " & dr("ApprovalStepKey"))
        Next
        'Go to the next step
        Steps.RowFilter = "DisplayOrder > " & CurrentStep("DisplayOrder")
        ' Steps must still hold the rows loaded by the caller. The next step is the first row the
        ' view yields, and the view has no Sort, so the list is assumed to come back in
        ' DisplayOrder order.
        u.logDebug(Steps.RowFilter)
        ' No later step: the current step is marked as the last step completed, and the status
        ' becomes Complete.
        If Steps.Count = 0 Then
            'Mark the current step completed
            u.logDebug("No More Steps - Marking Complete: " & lCurrentKey)
            d.RemoveParameters()
            d.AddParameter("@ApprovalStepKey", lCurrentKey)
            d.AddParameter("@LastStep", 1)
            d.ExecNonQuery("sptApprovalStepMarkCompleted")
            Me.ApprovalMoveStatus = MoveStatus.Complete
            Return False
        End If

        u.logDebug("Current Step: " & CurrentStep("Subject") & " \ " & CurrentStep("DisplayOrder") & " \ " & CurrentStep("Action") & " \ " & CurrentStep("ApprovalStepKey"))

        NextStep = Steps(0).Row


        u.logDebug("Next Step: " & NextStep("Subject") & " \ " & NextStep("DisplayOrder") & " \ " & NextStep("Action") & " \ " & NextStep("ApprovalStepKey"))

        Dim roundDetail As DataRow = f.GetRoundStepDetail(NextStep("ApprovalStepKey"))

        'Select the user that will be notified
        Dim dtStartDate As Date
        ' The due date comes from the next step's DaysToApprove, stored DueDate and project,
        ' counted from this time tomorrow.
        If NextStep("EnableRouting") = 1 Then
            dtStartDate = getReviewStepUserDueDate(EntityKey:=0, companyKey:=u.OverrideBlank(roundDetail("CompanyKey"), 0, ""), userKey:=UserKey, currentProjectKey:=u.OverrideBlank(roundDetail("ProjectKey"), 0, ""), currentApprovalStepKey:=NextStep("ApprovalStepKey"), addAday:=True)
        Else
            dtStartDate = getReviewStepUserDueDate(EntityKey:=0, companyKey:=u.OverrideBlank(roundDetail("CompanyKey"), 0, ""), userKey:=UserKey, currentProjectKey:=u.OverrideBlank(roundDetail("ProjectKey"), 0, ""), currentApprovalStepKey:=NextStep("ApprovalStepKey"), addAday:=True)
        End If

        'Setup of the next step with all of the pre-requits
        d.RemoveParameters()
        d.AddParameter("@ApprovalStepKey", lCurrentKey)
        d.AddParameter("@NextApprovalStepKey", NextStep("ApprovalStepKey"))
        d.AddParameter("@DateActivated", Now.ToShortDateString())
        d.AddParameter("@DueDate", dtStartDate.ToString())
        ' The setup procedure runs before the pause check, and the step row re-read below shows
        ' whether the move was held back.
        d.ExecNonQuery("sptApprovalStepSetupNextStep")


        ' A step without Pause, or one already Paused, counts as moved to the new step.
        If u.OverrideNull(CurrentStep("Pause"), 0) = 0 Or (u.OverrideNull(CurrentStep("Pause"), 0) = 1 And u.OverrideNull(CurrentStep("Paused"), 0) = 1) Then
            Me.ApprovalMoveStatus = MoveStatus.NewStep
            Return True
        Else

            d.RemoveParameters()
            d.AddParameter("@ApprovalStepKey", lCurrentKey)
            CurrentStep = d.ExecuteDataRow("sptApprovalStepGet")

            ' Completed, Pause and Paused all set means the move was held on this step, giving
            ' SameStep_Paused. CurrentStep now holds this re-read row.
            If u.OverrideNull(CurrentStep("Completed"), 0) = 1 And u.OverrideNull(CurrentStep("Pause"), 0) = 1 And u.OverrideNull(CurrentStep("Paused"), 0) = 1 Then
                'We were supposed to complete, and log that the completion was paused
                Me.ApprovalMoveStatus = MoveStatus.SameStep_Paused
            Else
                'If we made it this far, then we didn't pause anything.
                Me.ApprovalMoveStatus = MoveStatus.SameStep
            End If

            Return False
        End If

    End Function

    ''' <summary>
    ''' keys is a comma list of round keys. For each key, the stored user states decide whether the
    ''' active step advances or the next routed user is activated. A non-numeric key throws inside
    ''' the loop and the call returns False, after earlier keys were already processed. Errors added
    ''' along the way do not change a True result.
    ''' </summary>
    Function setEntityPosition(ByVal keys As String, ByVal UserKey As Long) As Boolean
        'Holds Keys in #,#,# format
        Dim e As Long
        Dim msNextSubject = ""
        Dim comments = ""
        Dim msEntityKeys As String()
        msEntityKeys = keys.Split(",")

        Dim f As New Functions
        Dim roundDetailRow As DataRow

        Dim us As New DBSession
        us.Load("user", UserKey)
        Try
            msFromEmail = u.OverrideBlank(us.UserEmail, us.SystemEmail("system@mailer.example"))
            Me.msEntity = "tReviewRound"
            If msEntityKeys.Length > 0 Then
                For i As Integer = 0 To msEntityKeys.Length - 1
                    e = CLng(msEntityKeys(i))

                    d.RemoveParameters()
                    d.AddParameter("@Entity", Me.msEntity)
                    d.AddParameter("@EntityKey", e)
                    Me.Steps = d.ExecuteDataView("sptApprovalStepGetActive")

                    If d.Populated Then
                        ' Takes Steps(0) without the ActiveStep = 1 filter that GetCurrentStep
                        ' applies. SetupNextStep then looks for the next step among the rows
                        ' returned by sptApprovalStepGetActive.
                        Me.CurrentStep = Me.Steps(0).Row

                        d.RemoveParameters()
                        d.AddParameter("@ApprovalStepKey", CurrentStep("ApprovalStepKey"))
                        Me.Users = d.ExecuteDataView("sptApprovalStepUserGetList")

                        Dim iNextAction As Short = Me.CurrentStep("Action")
                        Dim sNextSubject As String = Me.CurrentStep("Subject")

                        'If the Current Step
                        If Me.CurrentStep("EnableRouting") = 1 Then
                            If Me.Users.Count = 0 Then
                                'the user was not found on this step
                                u.ErrorAdd("The assigned user was not found on this step")
                            Else
                                'See if everyone has completed
                                Dim originalCount As Integer = Me.Users.Count
                                Me.Users.RowFilter = "CompletedUser = 1"
                                ' The filtered count equals the unfiltered one only when every
                                ' listed user has completed.
                                If originalCount = Me.Users.Count Then
                                    'Everyone already completed. Setup the next step.
                                    SetupNextStep(UserKey)
                                Else
                                    Me.Users.RowFilter = ""
                                    'Someone still needs to approve the deliverable
                                    'Assume that we will have a user
                                    Me.CurrentUser = Me.Users(0)
                                    'Load the next user
                                    Me.Users.RowFilter = "DisplayOrder > " & Me.CurrentUser("DisplayOrder")
                                    ' CurrentUser is the first row in the list, not necessarily
                                    ' the user who last acted.
                                    If Me.Users.Count = 0 Then
                                        'We need to advance to another step
                                        SetupNextStep(UserKey)
                                    Else
                                        Me.NextUser = Me.Users(0)

                                        roundDetailRow = f.GetRoundStepDetail(Me.CurrentStep("ApprovalStepKey"))

                                        Dim dtDueDate = getReviewStepUserDueDate(EntityKey:=0, companyKey:=u.OverrideBlank(roundDetailRow("CompanyKey"), 0, ""), userKey:=UserKey, currentProjectKey:=u.OverrideBlank(roundDetailRow("ProjectKey"), 0, ""), currentApprovalStepKey:=Me.CurrentStep("ApprovalStepKey"), addAday:=True)

                                        'There is a step in the user list that indicates who is next, update
                                        d.RemoveParameters()
                                        d.AddParameter("@ApprovalStepKey", Me.CurrentStep("ApprovalStepKey"))
                                        d.AddParameter("@UserKey", Me.CurrentUser("AssignedUserKey"))
                                        d.AddParameter("@NextUserKey", Me.NextUser("AssignedUserKey"))
                                        d.AddParameter("@Comments", comments)
                                        d.AddParameter("@DateActivated", Now.ToShortDateString)
                                        d.AddParameter("@DueDate", dtDueDate.ToString)
                                        ' comments is always empty here, and DateActivated is
                                        ' today's local date with no time.
                                        d.ExecNonQuery("sptApprovalStepUserSetNext")
                                        ' ApprovalMoveStatus is shared across all keys, so after
                                        ' the loop it holds whatever the last change set.
                                        ' Activating a next user is reported here as NewStep,
                                        ' where Approve reports the same case as SameStep.
                                        ApprovalMoveStatus = MoveStatus.NewStep
                                        Me.Users.RowFilter = "DisplayOrder = " & Me.CurrentUser("DisplayOrder")
                                    End If
                                End If
                            End If
                        Else
                            'There is no routing with this step    
                            If Me.CurrentStep("AllApprove") = 1 Then
                                'Check to see if all users have approved
                                Me.Users.RowFilter = "CompletedUser = 0"
                                ' With AllApprove and no routing, the step advances once nobody is
                                ' pending. A stored rejection is not checked here, as it is in
                                ' AllApprove.
                                If Me.Users.Count = 0 Then
                                    SetupNextStep(UserKey)
                                End If
                            Else
                                'Not all users must approve
                                'Check to see if anyone has already moved this to the next step
                                Me.Users.RowFilter = "CompletedUser = 1"
                                ' Without AllApprove, one completed user is enough to advance.
                                If Me.Users.Count >= 1 Then
                                    SetupNextStep(UserKey)
                                Else
                                    Me.Users.RowFilter = ""
                                End If
                            End If
                        End If


                    End If

                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends one mail per active user across every key in entityKeys, listing all rounds that user
    ''' is active on. Returns a NotifyStatus value: NoApprovers when the step set up by
    ''' SetupNextStep on this instance has no users, otherwise NoErrors.
    ''' </summary>
    Function NotifyApprovers(ByVal entity As String, ByVal entityKeys As String, ByVal messageType As String, ByVal s As DBSession, _
                             Optional ByVal message As String = "", Optional ByVal subject As String = "", Optional ByVal fromRoot As Boolean = False) As Integer
        Try
            Dim userList As New Hashtable
            Dim keys As String() = entityKeys.Split(",")
            For Each key As String In keys
                If Me.GetCurrentStep(u.OverrideBlank(key, 0, ""), entity) Then
                    Me.Users.RowFilter = "ActiveUser = 1"
                    'Since the active user can be various different types of people, we are going to just pass all
                    'all of the users and let the trigger approve template determine this information.
                    For Each row As DataRowView In Me.Users
                        ' The Hashtable maps AssignedUserKey to a comma list of round keys. A user
                        ' active on rounds 5 and 9 gets one entry, "5,9", and one mail.
                        If userList.ContainsKey(row("AssignedUserKey")) Then
                            userList(row("AssignedUserKey")) = userList(row("AssignedUserKey")) & "," & Me.CurrentStep("EntityKey")
                        Else
                            userList(row("AssignedUserKey")) = Me.CurrentStep("EntityKey")
                        End If
                    Next
                End If
            Next

            Me.SendMail(userList, entity, entityKeys, messageType, s, message, subject, fromRoot)

            ' NextStep is set only by SetupNextStep on this instance, so this check applies only
            ' after a step move made by the same object.
            If NextStep IsNot Nothing Then
                'Double check to make sure that people were notified
                d.RemoveParameters()
                d.AddParameter("@ApprovalStepKey", NextStep("ApprovalStepKey"))
                Dim dvReject As DataView = d.ExecuteDataView("sptApprovalStepUserGetList")

                If dvReject.Count = 0 Then
                    Return NotifyStatus.NoApprovers
                End If
            End If

            Return NotifyStatus.NoErrors
        Catch ex As Exception
            ' Rethrown as a plain Exception with the stack trace in the message; the original type
            ' and inner exception are not kept.
            Throw New Exception(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Each item in assignedUserKeys is read by name and may receive an ApprovalStepUserKey entry
    ''' through Add. It needs AssignedUserKey, ApprovalStepKey, ApprovalStepUserKey and
    ''' DateActivated. Any failure is added to Errors, so a caller can check ErrorCount to tell
    ''' whether users were activated or mailed.
    ''' </summary>
    Sub NotifyListOfApprovers(ByVal assignedUserKeys As Array, ByVal entity As String, ByVal entityKey As String, ByVal messageType As String, ByVal s As DBSession,
                              Optional ByVal message As String = "", Optional ByVal subject As String = "", Optional ByVal fromRoot As Boolean = False)
        Try
            Dim userList As New Hashtable
            For Each user As Object In assignedUserKeys
                If userList.ContainsKey(user("AssignedUserKey")) Then
                    userList(user("AssignedUserKey")) = userList(user("AssignedUserKey")) & "," & entityKey
                Else
                    userList(user("AssignedUserKey")) = entityKey
                End If
                'We need to add the user to the step

                If u.OverrideBlank(user("ApprovalStepUserKey"), 0, "") = 0 Then
                    ' The step-user key is looked up even for inactive rows and stored back on the
                    ' item before the activation call below, which needs it.
                    d.RemoveParameters()
                    d.AddParameter("@ApprovalStepKey", user("ApprovalStepKey"))
                    d.AddParameter("@UserKey", user("AssignedUserKey"))
                    d.AddParameter("@IgnoreActiveState", 1)
                    Dim dr As DataRow = d.ExecuteDataRow("sptApprovalStepUserGet")

                    If d.Populated Then
                        user.Add("ApprovalStepUserKey", dr("ApprovalStepUserKey"))
                    End If
                End If

                ' A user without DateActivated is made active on the step before any mail goes
                ' out.
                If u.OverrideBlank(user("DateActivated")) = "" Then
                    d.RemoveParameters()
                    d.AddParameter("@ApprovalStepUserKey", user("ApprovalStepUserKey"))
                    d.AddParameter("@ApprovalStepKey", user("ApprovalStepKey"))
                    d.ExecNonQuery("sptApprovalStepUserUpdateActive")
                End If


            Next

            ' Mail goes out only after every user was handled, so one failure above stops all of
            ' it.
            Me.SendMail(userList, entity, entityKey, messageType, s, message, subject, fromRoot)
        Catch ex As Exception
            u.ErrorAdd(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One mail per Hashtable entry: Key is the user key, Value the comma list of round keys sent
    ''' as RoundKeys. Users without an email address are passed over. The body is fetched from the
    ''' email page; if that fails, that user gets no mail and no error is recorded.
    ''' </summary>
    Private Sub SendMail(ByVal userList As Hashtable, ByVal entity As String, ByVal entityKeys As String, ByVal messageType As String, ByVal s As DBSession,
                          Optional ByVal message As String = "", Optional ByVal subject As String = "", Optional ByVal fromRoot As Boolean = False)
        Try
            Dim strURL As String
            Dim e As SMTP
            Dim drUser As DataRow
            Dim sComments As String = ""
            Dim sendUser As Object
            Dim drPrefs1 As DataRow = Nothing
            Dim msForceSystemAsFrom As String = ""
            For Each sendUser In userList
                Dim f As New Functions
                drUser = f.GetUserRow(sendUser.Key)


                'load the preferences for the company one time
                If drPrefs1 Is Nothing Then
                    ' Company preferences come from the session's company and are read once for
                    ' all recipients.
                    drPrefs1 = f.GetPreferenceRow(s.CompanyKey)
                    ' ForceSystemAsFrom = 1 makes the company's SystemEmail the fallback sender in
                    ' place of the session's system address.
                    If drPrefs1 IsNot Nothing AndAlso u.OverrideBlank(drPrefs1("ForceSystemAsFrom"), 0, "") = 1 Then
                        msForceSystemAsFrom = u.OverrideBlank(drPrefs1("SystemEmail"))
                    End If
                End If


                If u.OverrideNull(drUser("Email")).Length > 0 Then
                    e = New SMTP(s, Nothing)

                    Dim sFrom As String = ""
                    Dim sSubject As String = ""

                    Dim sExpiresTime As String
                    Dim sTimeNow As Date = Date.Now
                    ' Links expire five days from now in server local time, sent as
                    ' culture-formatted text.
                    sTimeNow = sTimeNow.AddDays(5)

                    sExpiresTime = sTimeNow.ToString

                    Select Case entity
                        Case "tReviewRound"
                            Dim drRound As DataRow = f.GetRound(CStr(sendUser.Value).Split(","c)(0))
                            msEmailDirectory = "emails"
                            Select Case messageType
                                Case ApprovalProcessV2.MESSAGETYPE_INVITE
                                    msEmailPage = "review_invite_others.aspx"
                                Case ApprovalProcessV2.MESSAGETYPE_COMMENT
                                    If u.OverrideBlank(drRound("Platinum"), False, "") Then
                                        msEmailPage = "review_each_comment_plat.aspx"
                                    Else
                                        msEmailPage = "review_each_comment.aspx"
                                    End If
                                Case ApprovalProcessV2.MESSAGETYPE_SEND
                                    msEmailPage = "review_initial_invite.aspx"
                                Case Else
                                    If u.OverrideBlank(drRound("Platinum"), False, "") Then
                                        msEmailPage = "review_approve_plat.aspx"
                                    Else
                                        msEmailPage = "review_approve.aspx"
                                    End If
                            End Select


                            ' mlApprovalStepKey is the step loaded last on this instance, so a
                            ' link covering several rounds carries only that one step key.
                            strURL = "CompanyKey=" & s.CompanyKey & "&UserKey=" & sendUser.Key & "&RoundKeys=" & sendUser.Value & "&MessageType=" & messageType & "&ApprovalStepKey=" & mlApprovalStepKey & "&ExpiresTime=" & sExpiresTime

                            msSubject = u.OverrideBlank(subject, "Deliverable Review")

                        Case Else

                    End Select

                    Dim sBody As String
                    ' InstallLocation DEVELOPMENT fetches the email pages from localhost instead
                    ' of PublicSiteAddress.
                    If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                        sBody = u.BuildLink("http://localhost/wjapp/emails/" & msEmailPage, strURL, False)
                    Else
                        sBody = u.BuildLink(u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/emails/" & msEmailPage, strURL, False)
                    End If
                    If e.GetBodyFromURL(sBody) Then
                        sComments = u.OverrideBlank(message)

                        e.Subject = msSubject
                        e.ReplaceText("[MESSAGE]", sComments)
                        ' The sender is the round owner, the session user or the fallback, as
                        ' getFromAddress decides for this user's rounds.
                        e.From = Me.getFromAddress(sendUser.value, s.UserEmail, u.OverrideBlank(msForceSystemAsFrom, s.SystemEmail("system@mailer.example")))
                        e.AddTo(drUser("Email"), "")
                        e.SendMail()

                    End If
                    e = Nothing
                End If

            Next
        Catch ex As Exception
            Throw New Exception(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' One owner across the rounds gives that owner's email, or systemEmail when it is blank.
    ''' Several owners give userEmail, and no rows give systemEmail. Example: rounds "5,9" with two
    ''' different owners send from the acting user.
    ''' </summary>
    Private Function getFromAddress(ByVal roundKeys As String, ByVal userEmail As String, ByVal systemEmail As String) As String
        'By default we will use the system email
        Dim emailAddress As String = systemEmail
        'Hopefully this function determines that owner of a group of rounds
        d.RemoveParameters()
        ' Pipes are turned into commas, so both forms of key list work.
        d.AddParameter("@keys", roundKeys.Replace("|", ","))
        Dim ownerView As DataView = d.ExecuteDataView("sptReviewDeliverableGetOwner")
        If d.Populated Then
            If ownerView.Table.Rows.Count > 1 Then
                'If we have more than one owner, then use the current user
                emailAddress = userEmail
            ElseIf ownerView.Table.Rows.Count = 1 Then
                'If only one owner, then use ther email address of the owner
                emailAddress = u.OverrideBlank(ownerView.Table.Rows(0)("OwnerEmail"), systemEmail)
            End If
        End If
        Return emailAddress
    End Function

    ''' <summary>
    ''' Loads only CurrentStep and NotifyList, taking Steps(0) without the ActiveStep = 1 filter
    ''' that GetCurrentStep uses. Users and mlApprovalStepKey are left as they were.
    ''' </summary>
    Function LoadNotifyUsers(ByVal EntityKey As Long, Optional ByVal Entity As String = "tReviewRound") As Boolean
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        Steps = d.ExecuteDataView("sptApprovalStepGetActive")

        If d.Populated Then
            CurrentStep = Steps(0).Row
            'Load list of users to be notified
            d.RemoveParameters()
            d.AddParameter("@ApprovalStepKey", CurrentStep("ApprovalStepKey"))
            NotifyList = d.ExecuteDataView("sptApprovalStepNotifyUserGetList")
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Mails everyone in NotifyList, so GetCurrentStep or LoadNotifyUsers must run first. Any
    ''' failure, including a missing list, stops the remaining mails and is added to Errors.
    ''' </summary>
    Sub NotifyNotifyUsers(ByVal Entity As String, ByVal EntityKey As Long, ByVal messageType As String, ByVal s As DBSession,
                          Optional ByVal message As String = "", Optional ByVal subject As String = "", Optional ByVal fromRoot As Boolean = False,
                          Optional ByVal moveStatus As Integer = 0, Optional ByVal page As Integer = 0, Optional ByVal parentCommentKey As Integer = 0)


        Try
            Dim sURL As String
            Dim sComments As String = ""
            Dim sPaging As String = ""

            Dim drPrefs As DataRow = Nothing

            Dim msForceSystemAsFrom As String = ""
            Dim f As New Functions
            drPrefs = f.GetPreferenceRow(s.CompanyKey)
            If drPrefs IsNot Nothing AndAlso u.OverrideBlank(drPrefs("ForceSystemAsFrom"), 0, "") = 1 Then
                msForceSystemAsFrom = u.OverrideBlank(drPrefs("SystemEmail"))
            End If


            For Each drvUser As DataRowView In Me.NotifyList
                If u.OverrideNull(drvUser("Email")).Length > 0 Then
                    Dim e As SMTP

                    Dim sFrom As String = ""
                    Dim sSubject As String = ""


                    Dim sExpiresTime As String
                    Dim sTimeNow As Date = Date.Now
                    sTimeNow = sTimeNow.AddDays(5)

                    sExpiresTime = sTimeNow.ToString

                    ' An msEntity set by an earlier Approve call wins over the Entity argument.
                    Select Case u.OverrideBlank(msEntity, Entity)
                        Case "tReviewRound"
                            Dim drRound As DataRow = f.GetRound(EntityKey)
                            msEmailDirectory = "emails"
                            Select Case messageType
                                Case ApprovalProcessV2.MESSAGETYPE_INVITE
                                    msEmailPage = "review_invite_others.aspx"
                                Case ApprovalProcessV2.MESSAGETYPE_COMMENT
                                    If u.OverrideBlank(drRound("Platinum"), False, "") Then
                                        msEmailPage = "review_each_comment_plat.aspx"
                                    Else
                                        msEmailPage = "review_each_comment.aspx"
                                    End If
                                Case ApprovalProcessV2.MESSAGETYPE_SEND
                                    msEmailPage = "review_initial_invite.aspx"
                                Case Else
                                    If u.OverrideBlank(drRound("Platinum"), False, "") Then
                                        msEmailPage = "review_approve_plat.aspx"
                                    Else
                                        msEmailPage = "review_approve.aspx"
                                    End If
                            End Select

                            If page > 0 Then
                                sPaging = "&Page=" & page
                            End If

                            ' UserKey is the sender (the session user) and NotifyUserKey the
                            ' recipient. Page is added only when it is above 0.
                            sURL = "NotifyUserKey=" & u.OverrideBlank(drvUser("AssignedUserKey"), 0, "") & "&CompanyKey=" & s.CompanyKey & "&UserKey=" & s.UserKey & "&RoundKeys=" & EntityKey & _
                                "&UpdateNotifyUsers=1&MessageType=" & messageType & "&ApprovalStepKey=" & mlApprovalStepKey & "&MoveStatus=" & moveStatus & sPaging & "&ParentCommentKey=" & parentCommentKey & "&ExpiresTime=" & sExpiresTime
                            msSubject = u.OverrideBlank(subject, "Deliverable Update")


                    End Select

                    e = New SMTP(s, Nothing)

                    Dim sBody As String
                    If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                        sBody = u.BuildLink("http://localhost/wjapp/emails/" & msEmailPage, sURL, False)
                    Else
                        sBody = u.BuildLink(u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/emails/" & msEmailPage, sURL, False)
                    End If
                    If e.GetBodyFromURL(sBody) Then
                        sComments = u.OverrideBlank(message)

                        e.Subject = msSubject
                        e.ReplaceText("[MESSAGE]", sComments)

                        ' Comment mails come from the session user when it has an address; every
                        ' other type follows the owner rule in getFromAddress.
                        If messageType = ApprovalProcessV2.MESSAGETYPE_COMMENT Then
                            'Messages should go from the user that initiated the communiation, so we do not need to look up an owner, but we need to know if our user has a valid email address.
                            If s.UserEmail.Length > 0 Then
                                e.From = s.UserEmail
                            Else
                                e.From = Me.getFromAddress(EntityKey, s.UserEmail, u.OverrideBlank(msForceSystemAsFrom, s.SystemEmail("system@mailer.example")))
                            End If
                        Else
                            e.From = getFromAddress(EntityKey, s.UserEmail, u.OverrideBlank(msForceSystemAsFrom, s.SystemEmail("system@mailer.example")))
                        End If

                        e.AddTo(drvUser("Email"), "")
                        e.SendMail()

                    End If

                End If
            Next

        Catch ex As Exception
            u.ErrorAdd(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, with its own DAL and Utilities, so failures here do not show in ErrorCount or
    ''' Errors. An approvalStepKey above 0 selects the step directly; otherwise the step is found by
    ''' entity and entityKey. The result is always False.
    ''' </summary>
    Public Shared Function SetReminder(Optional ByVal approvalStepKey As Long = 0, Optional ByVal entityKey As Long = 0, Optional ByVal entity As String = "tReviewRound") As Boolean
        Dim d As New DAL
        Dim u As New Utilities

        Dim drStep As DataRow

        'Get the current approval step row and the users attached
        Dim dvStepUser As DataView
        If approvalStepKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("@ApprovalStepKey", approvalStepKey)
            drStep = d.ExecuteDataRow("sptApprovalStepGet")
        Else
            d.RemoveParameters()
            d.AddParameter("@Entity", entity)
            d.AddParameter("@EntityKey", entityKey)
            drStep = d.ExecuteDataRow("sptApprovalStepGetKey")
        End If
        If d.Populated Then
            d.RemoveParameters()
            d.AddParameter("@ApprovalStepKey", drStep("ApprovalStepKey"))
            dvStepUser = d.ExecuteDataView("sptApprovalStepUserGetList")
            ' Only active users get a reminder start; inactive rows keep whatever they had.
            dvStepUser.RowFilter = "ActiveUser=1"

            Dim startDate As Date

            For Each drvUser As DataRowView In dvStepUser
                ' The step's DueDate applies to every active user and wins over each user's own
                ' DueDate. A user with neither gets no reminder.
                If u.OverrideBlank(drStep("DueDate")).Length > 0 Or u.OverrideBlank(drvUser("DueDate")).Length > 0 Then

                    Dim dueDate As Date
                    If u.OverrideBlank(drStep("DueDate")).Length > 0 Then
                        dueDate = drStep("DueDate")
                    Else
                        dueDate = drvUser("DueDate")
                    End If

                    'Reminders must be greater than 1
                    If u.OverrideBlank(drStep("ReminderType"), -1, "") >= 0 Then
                        Dim sSQL As String
                        Select Case u.OverrideBlank(drStep("ReminderType"), -1, "")
                            Case 0 'Days
                                ' An interval below 1 is treated as 1. Example: due Friday 17:00
                                ' with type 0 and interval 2 gives a reminder start of Wednesday
                                ' 17:00; type 1 with interval 4 gives Friday 13:00.
                                startDate = dueDate.AddDays(IIf(drStep("ReminderInterval") < 1, 1, drStep("ReminderInterval")) * -1)
                            Case 1 'Hours
                                startDate = dueDate.AddHours(IIf(drStep("ReminderInterval") < 1, 1, drStep("ReminderInterval")) * -1)
                        End Select
                        sSQL = "UPDATE tApprovalStepUser SET StartReminder = @StartReminder WHERE ApprovalStepUserKey = @ApprovalStepUserKey"
                        d.RemoveParameters()
                        d.AddParameter("@StartReminder", startDate.ToString)
                        d.AddParameter("@ApprovalStepUserKey", drvUser("ApprovalStepUserKey"))
                        d.ExecNonQuery(CommandType.Text, sSQL, False)
                    End If
                End If
            Next
        End If
        Return False


    End Function


    ''' <summary>
    ''' Shared, with its own DAL and Utilities, so nothing that goes wrong here reaches the
    ''' instance's Errors. The time part of the result follows the start point: now plus a day, 5:00
    ''' PM today, or the time in the given due date.
    ''' </summary>
    Public Shared Function getReviewStepUserDueDate(ByVal entityKey As Long, ByVal companyKey As Long, ByVal userKey As Long, Optional currentDueDate As String = "", Optional ByVal currentProjectKey As Long = 0, Optional ByVal currentApprovalStepKey As Long = 0, Optional ByVal addAday As Boolean = False, Optional ByVal prefDefaultApproveDays As Integer = -1) As Date
        Dim d As New DAL
        Dim u As New Utilities
        Dim f As New Functions

        Dim drStep As DataRow
        Dim drProject As DataRow

        Dim entityProjectKey As Long = 0
        Dim workMon As Integer = 1
        Dim workTue As Integer = 1
        Dim workWed As Integer = 1
        Dim workThur As Integer = 1
        Dim workFri As Integer = 1
        Dim workSat As Integer = 0
        Dim workSun As Integer = 0

        Dim dueDate, tempDate As Date

        Dim hasProject As Boolean = False

        Dim i As Integer = 0
        Dim days As Integer = 0

        Dim stopped As Boolean = False
        Dim activeDay As Boolean = False
        Dim dayOnline As Boolean = True

        Dim currentDay As Integer
        Dim currentDueDateString As String = ""
        Dim usingDefaultCompanySettings As Boolean = False

        Dim cal As New GALTEVIO.Framework.CommonFunctions.ListManager()
        cal.companyKey = companyKey
        cal.userKey = userKey
        ' Blackout dates are read once per call, before the date mode is chosen, and both loops
        ' use them.
        Dim blackOutDates As DataTable = cal.getBlockOutOnScheduleAll(True, True, Nothing, Date.MinValue, Date.MinValue, True)


        'Get the current approval step row and the users attached
        If entityKey > 0 Then
            ' entityKey above 0 reads the step by round; currentApprovalStepKey is used only when
            ' entityKey is 0. With neither, days stays 0 and the result is the first working day
            ' from now. The exception is a prefDefaultApproveDays above 0, which replaces whatever
            ' days the step held.
            d.RemoveParameters()
            d.AddParameter("@Entity", "tReviewRound")
            d.AddParameter("@EntityKey", entityKey)
            drStep = d.ExecuteDataRow("sptApprovalStepGetKey")

            entityProjectKey = u.OverrideBlank(drStep("ProjectKey"), 0, "")

            days = u.OverrideBlank(drStep("DaysToApprove"), 0, "")
            currentDueDateString = u.OverrideBlank(drStep("DueDate"))
        Else
            If currentApprovalStepKey > 0 Then
                'We will get the information needed by using an approval step key
                d.RemoveParameters()
                d.AddParameter("@ApprovalStepKey", currentApprovalStepKey)
                drStep = d.ExecuteDataRow("sptApprovalStepGetDelAllDetails")

                entityProjectKey = u.OverrideBlank(drStep("ProjectKey"), 0, "")
                days = u.OverrideBlank(drStep("DaysToApprove"), 0, "")
                currentDueDateString = u.OverrideBlank(drStep("DueDate"))
            End If

            'Deliverable may not have been created.
        End If

        'Override the number of days if needed.
        If prefDefaultApproveDays > 0 Then days = prefDefaultApproveDays

        'Now that we know the current project key we can get all of the day information
        If entityProjectKey > 0 Then
            ' The step's own project wins; currentProjectKey is used only when the step has none.
            ' Without any project the week defaults to Monday to Friday.
            hasProject = True
            drProject = f.GetProjectRow(entityProjectKey)
        Else
            If currentProjectKey > 0 Then
                'we are assuming that this would override the actual project key
                hasProject = True
                drProject = f.GetProjectRow(currentProjectKey)
            End If

        End If

        If hasProject Then
            ' A blank project column becomes 0, which makes that weekday non-working.
            workMon = u.OverrideBlank(drProject("WorkMon"), 0, "")
            workTue = u.OverrideBlank(drProject("WorkTue"), 0, "")
            workWed = u.OverrideBlank(drProject("WorkWed"), 0, "")
            workThur = u.OverrideBlank(drProject("WorkThur"), 0, "")
            workFri = u.OverrideBlank(drProject("WorkFri"), 0, "")
            workSat = u.OverrideBlank(drProject("WorkSat"), 0, "")
            workSun = u.OverrideBlank(drProject("WorkSun"), 0, "")
        End If

        ' A passed currentDueDate wins over the step's stored DueDate. Either one is only moved
        ' forward to a working day, never counted out by DaysToApprove.
        If currentDueDate.Length > 0 Then
            dueDate = CDate(currentDueDate)
            usingDefaultCompanySettings = True
        Else
            If currentDueDateString.Length > 0 Then
                dueDate = CDate(currentDueDateString)
                usingDefaultCompanySettings = True
            Else

                ' addAday starts from this time tomorrow; otherwise the start is 5:00 PM local
                ' today. Either way the value is converted to UTC before the weekday is taken, so
                ' near midnight the weekday and blackout checks use the UTC date.
                If addAday = True Then
                    tempDate = Now.AddDays(1)
                    dueDate = tempDate.ToUniversalTime
                Else
                    tempDate = Now.AddDays(0)
                    tempDate = CDate(tempDate.ToShortDateString & " 5:00PM")

                    dueDate = tempDate.ToUniversalTime
                End If

                'If there are no days to approve then the deliverable does not have any due date.
                If u.OverrideBlank(days, 0, "") = 0 Then usingDefaultCompanySettings = True
            End If
        End If

        ' With a given due date, or with no days to approve, nothing is counted. The date only
        ' moves forward a day at a time until it lands on a working day that no company-wide
        ' blackout covers. A date already on such a day is returned unchanged.
        If usingDefaultCompanySettings Then
            ' tempDate keeps only the date, for the blackout checks. dueDate keeps its time of
            ' day, and that time is returned with the result.
            tempDate = CDate(dueDate.ToShortDateString)
            currentDay = dueDate.DayOfWeek

            ' Same precondition as the counting loop: if no weekday is marked as working, this
            ' loop never stops.
            While (stopped = False)

                Select Case currentDay
                    Case 1 'Monday
                        If workMon = 1 Then activeDay = True
                    Case 2 'Tuesday
                        If workTue = 1 Then activeDay = True
                    Case 3 'Wednessday
                        If workWed = 1 Then activeDay = True
                    Case 4 'Thursday
                        If workThur = 1 Then activeDay = True
                    Case 5 'Friday
                        If workFri = 1 Then activeDay = True
                    Case 6 'Saturday
                        If workSat = 1 Then activeDay = True
                    Case 0 'Sunday
                        If workSun = 1 Then activeDay = True
                End Select

                'Has a block been reached?
                If activeDay Then
                    For Each row As DataRow In blackOutDates.Rows
                        'If date has not been reached then offline
                        Dim userStart As Date = row("EventStart").ToShortDateString
                        ' Both ends lose their time of day, so a blackout covers whole days, and
                        ' its first and last days both count as blocked.
                        Dim userEnd As Date = row("EventEnd").ToShortDateString
                        Dim userBlackOutKey As Long = u.OverrideBlank(row("UserKey"), -1, "")

                        ' Only rows whose UserKey comes back as -1 from OverrideBlank block a day.
                        ' Blackout rows tied to a user are passed over here.
                        If userBlackOutKey = -1 Then
                            If Not tempDate < userStart Then
                                'If date has not been passed then offline
                                If Not tempDate > userEnd Then
                                    dayOnline = False
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If

                'Has a block been passed
                If (activeDay And dayOnline) Then
                    'This is an active day
                    stopped = True
                Else
                    dueDate = dueDate.AddDays(1)
                    tempDate = CDate(dueDate.ToShortDateString)
                    currentDay = dueDate.DayOfWeek
                    activeDay = False
                    dayOnline = True
                End If
            End While
        Else

            'We will add WRR to the Due date until we reach the number of days
            'Increment due date to next active day
            tempDate = CDate(dueDate.ToShortDateString)
            currentDay = dueDate.DayOfWeek

            ' This loop ends only when i counts up to days, so days must be positive here (zero
            ' goes to the other branch). At least one weekday must also be marked as working, or
            ' the loop never stops.
            While (Not i = days)

                Select Case currentDay
                    Case 1 ' monday
                        If workMon = 1 Then
                            activeDay = True
                        End If
                    Case 2 'tuesday
                        If workTue = 1 Then
                            activeDay = True
                        End If
                    Case 3 '  wednessday
                        If workWed = 1 Then
                            activeDay = True
                        End If
                    Case 4 '  thursday
                        If workThur = 1 Then
                            activeDay = True
                        End If
                    Case 5 '  friday
                        If workFri = 1 Then
                            activeDay = True
                        End If
                    Case 6 '  saturday
                        If workSat = 1 Then
                            activeDay = True
                        End If
                    Case 0 '  sunday
                        If (workSun = 1) Then
                            activeDay = True
                        End If
                End Select

                'Has a block been reached?
                If activeDay Then
                    For Each row As DataRow In blackOutDates.Rows
                        'If date has not been reached then offline
                        Dim userStart As Date = row("EventStart").ToShortDateString
                        Dim userEnd As Date = row("EventEnd").ToShortDateString
                        Dim userBlackOutKey As Long = u.OverrideBlank(row("UserKey"), -1, "")

                        If userBlackOutKey = -1 Then
                            If Not tempDate < userStart Then
                                'If date has not been passed then offline
                                If Not tempDate > userEnd Then
                                    dayOnline = False
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If

                ' The day the count starts on is day one if it is a working day. Example with
                ' Monday to Friday working and no blackouts: days = 3 from a Friday gives Friday
                ' (1), skips Saturday and Sunday, then Monday (2) and Tuesday (3). The result is
                ' Tuesday, keeping the start time of day.
                If activeDay And dayOnline Then
                    ' This is a work day.
                    i += 1
                    ' Only increment date if not the last day
                    If i < days Then
                        dueDate = dueDate.AddDays(1)
                        tempDate = CDate(dueDate.ToShortDateString)
                        currentDay = dueDate.DayOfWeek
                        activeDay = False
                        dayOnline = True
                    End If
                Else
                    ' This is not a work day. Increment date and try again.
                    dueDate = dueDate.AddDays(1)
                    tempDate = CDate(dueDate.ToShortDateString)
                    currentDay = dueDate.DayOfWeek
                    activeDay = False
                    dayOnline = True
                End If

            End While
        End If
        Return dueDate
    End Function
End Class
End Namespace
