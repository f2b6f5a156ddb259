Imports EWSoftware.PDI
Imports System.Web
Imports nsoftware.IPWork
Imports System.Text.RegularExpressions
Imports System.Reflection

Namespace Sync
Partial Public Class Core
    ''' <summary>
    ''' Used only by getFolders and getServerList, which return its folder and server lists
    ''' unchanged in the result table.
    ''' </summary>
    Private appComm As New Communications
    ''' <summary>
    ''' Per-call output table. initRequest replaces it with a new Hashtable at the start of each
    ''' public call, addResult fills it, and setResult adds the error and fatal flags before
    ''' returning this same instance.
    ''' </summary>
    Private result As Hashtable
    ''' <summary>
    ''' Holds the table returned by the most recent helper: getConfiguration, getApplicationItems or
    ''' sendApplicationUpdates. Each of those calls overwrites it. returnErrors and the fatal-error
    ''' checks read whichever table was stored last, so the order of the calls decides what gets
    ''' inspected.
    ''' </summary>
    Private returnResult As Hashtable
    ''' <summary>
    ''' Message list shared by every method of the instance. addError and appendErrors append to it,
    ''' clearErrors empties it on each successful initRequest, and setResult places this same list
    ''' under the "errors" key.
    ''' </summary>
    Private errors As New ArrayList
    Private userKey As Int64
    ''' <summary>
    ''' Zero means init received no user-specific zone, and assignDate then falls back to
    ''' timeZoneIndex.
    ''' </summary>
    Private userTimeZoneIndex As Int64 = 0
    Private companyKey As Int64
    Private timeZoneIndex As Int32
    ''' <summary>
    ''' Created fresh in init, and every query in this class goes through it. Parameters accumulate
    ''' on the object between calls, so each stored-procedure or text call site begins with
    ''' RemoveParameters to keep the previous call's values from being sent again.
    ''' </summary>
    Private d As DAL
    Private d2 As DAL
    Private f As Functions = New Functions
    ''' <summary>
    ''' Shared helper for logging to LOG_FILE, null and blank substitution, database value
    ''' conversion, time-zone conversion and emailing caught exceptions.
    ''' </summary>
    Private u As Utilities = New Utilities
    Private application As String

    ''' <summary>
    ''' Set only by init. initRequest refuses to run any public operation until it is True.
    ''' </summary>
    Private initialized As Boolean
    Private connectInfo As DataView
    ''' <summary>
    ''' Filled by startSync from the user's sync preferences. When a contact vanishes from one side,
    ''' True turns the change into a real delete (ACTION_ITEM_DELETE) and False into a mark-delete
    ''' (ACTION_ITEM_MARK_DELETE).
    ''' </summary>
    Private syncDeleteContacts As Boolean
    ''' <summary>
    ''' The same choice for calendar folders. dorlemexDeleteEvent also checks this flag, so with
    ''' False an event delete sent to the application removes nothing.
    ''' </summary>
    Private syncDeleteEvents As Boolean
    ''' <summary>
    ''' Reset in syncFolderBegin and set when a fatal error table comes back. Once set, setResult
    ''' adds a "fatalErrors" key, and syncItems stops before the data store lists are built.
    ''' </summary>
    Private syncHasFatalErrors As Boolean
    Private syncFatalErrors As ArrayList
    ''' <summary>
    ''' The folder being synced. Its folderType picks contact or event logic, its syncDirection
    ''' picks the mingleItems branch, and its application and data store folder keys scope every
    ''' tSyncItem query.
    ''' </summary>
    Private syncCurrentFolder As Folder

    ''' <summary>
    ''' True when the caller reports the data store folder as deleted. syncItems then marks every
    ''' truth item ACTION_FOLDER_DELETE, mingleItems turns that into UPDATE_FOLDER_DELETE, and the
    ''' commit methods turn it into row deletes.
    ''' </summary>
    Private syncDSFolderDeleted As Boolean
    ''' <summary>
    ''' Changed items sent by the client for the current folder. Each is read as an ISyncItem and
    ''' matched against the truth table by dataStoreItemID.
    ''' </summary>
    Private syncDataStoreItems As ArrayList
    ''' <summary>
    ''' Optional table, keyed by data store item ID, of everything still present on the data store
    ''' side. A truth item whose ID is absent is treated as deleted there. When this is Nothing,
    ''' that deletion pass is skipped entirely.
    ''' </summary>
    Private syncDataStoreCheckItems As Hashtable
    Private syncApplicationItems As ArrayList
    ''' <summary>
    ''' The truth table: one TruthItem per tracked item pair, keyed by the integer counter
    ''' syncTruthItemsIdx. syncAppKey and syncDSID map the two sides' keys to these integers, and
    ''' mingleItems writes each item's final updateAction here.
    ''' </summary>
    Private syncTruthItems As Hashtable
    ''' <summary>
    ''' Last index handed out. Every add increments it first, so the first truth item is stored
    ''' under 1.
    ''' </summary>
    Private syncTruthItemsIdx As Integer
    ''' <summary>
    ''' Entries are first-wins: syncItems only adds a key that is not already present. If two
    ''' tSyncItem rows share a key, lookups reach the lower index.
    ''' </summary>
    Private syncAppKey As Hashtable  ' hash of AppItem keys for reference to syncTruthItems index
    Private syncDSID As Hashtable    ' hash of DataStoreItem IDs for reference to syncTruthItems index
    Private syncUserKey As Int64 = -1
    ''' <summary>
    ''' Set from sendApplicationUpdates. Each table maps dataStoreItemID to the applicationItemKey
    ''' the application ended up with for that item.
    ''' </summary>
    Private syncAppAdd As Hashtable
    Private syncAppUpdate As Hashtable
    Private syncAppDelete As Hashtable
    ''' <summary>
    ''' Each of these three holds a single key ("add", "update" or "delete") whose ArrayList is what
    ''' the client must apply to the data store. syncFolderBegin resets them, sendClientDSUpdates
    ''' fills them, and syncFolderBegin returns the lists.
    ''' </summary>
    Private syncDSAdd As Hashtable
    Private syncDSUpdate As Hashtable
    Private syncDSDelete As Hashtable
    ''' <summary>
    ''' Truth items whose outcome changes only the application side or its bookkeeping, keyed 0, 1,
    ''' 2… in the order sendClientDSUpdates meets them. syncFolderAppCommit turns each one into a
    ''' tSyncItem write.
    ''' </summary>
    Private syncCommit As Hashtable
    ''' <summary>
    ''' Maps an event UID to the calendar key of the master inserted for it in this run. Later items
    ''' with the same UID are then stored as children of that master instead of as a new series.
    ''' </summary>
    Private eventParentChild As New Hashtable
    Private exceptionEventParentChild As New Hashtable 'used to make sure we don't delete parent events that have child exceptions 
    ''' <summary>
    ''' Calendar keys of recurring events that were updated with no modified or deleted occurrences.
    ''' syncExceptionCleanup removes their stored exceptions unless the key is also in
    ''' exceptionEventParentChild.
    ''' </summary>
    Private exceptionCleanup As New Hashtable
    Private con As Object
    ''' <summary>
    ''' Late-bound address service received in init. addAddress, updateAddress and deleteAddress set
    ''' its entityKey and call its insert, update and delete members.
    ''' </summary>
    Private add As Object

    ''' <summary>
    ''' Copied from the folder's firstSync flag in syncItems. When True, the event deletion rules
    ''' skip the start-date window and decide by the delete preference alone.
    ''' </summary>
    Private mbFirstSync As Boolean = False

    ''' <summary>
    ''' HTTP-style status values that the event helpers pass to addError, so these codes end up in
    ''' the errors list alongside text messages.
    ''' </summary>
    Private Enum StatusCodes
        MULTISTATUS = 207
        BAD_REQUEST = 400
        NOT_FOUND = 404
        FORBIDDEN = 403
        INTERNAL_SERVER_ERROR = 500
        METHOD_NOT_ALLOWED = 405
        NO_CONTENT = 204
        OK = 200
    End Enum

    ''' <summary>
    ''' Must be called before any other public member. It creates the DAL, empties the error list,
    ''' and stores the identity and mode that every later query and branch uses. userTZIndx defaults
    ''' to 0, which assignDate reads as "no user zone".
    ''' </summary>
    Public Sub init(ByVal userKey As Int64, ByVal companyKey As Int64, ByVal timeZoneIndex As Int32, ByVal application As String, ByVal con As Object, ByVal add As Object, Optional ByVal userTZIndx As Int64 = 0)
        d = New DAL
        clearErrors()

        Me.userKey = userKey
        Me.companyKey = companyKey
        Me.timeZoneIndex = timeZoneIndex
        Me.application = application
        ' there's probably a more efficient way to do this but we
        ' can't count on the user's client 
        Me.userTimeZoneIndex = userTZIndx

        Me.con = con
        Me.add = add
        Me.initialized = True

    End Sub

    ''' <summary>
    ''' Loads the delete preferences that steer the deletion rules for this instance. Call it after
    ''' init and before syncFolderBegin. The returned table holds only errors, if there are any.
    ''' </summary>
    Public Function startSync() As Hashtable

        If Not initRequest() Then
            Return setResult()
        End If

        returnResult = getConfiguration()
        If returnErrors() Then
            Return setResult()
        End If

        ' Only the exact value "1" enables deletes. If getConfiguration found no preference row,
        ' its table is empty, the lookup yields Nothing, the comparison fails, and both flags end
        ' up False.
        If returnResult("syncDeleteContacts") = "1" Then
            syncDeleteContacts = True
        Else
            syncDeleteContacts = False
        End If

        If returnResult("syncDeleteEvents") = "1" Then
            syncDeleteEvents = True
        Else
            syncDeleteEvents = False
        End If

        Return setResult()

    End Function

    ''' <summary>
    ''' Entry point for one folder. It clears the per-folder state, stores the client's items and
    ''' the optional check list, runs syncItems for the supported modes, and returns the adds,
    ''' updates and deletes the client must apply to the data store.
    ''' </summary>
    Public Function syncFolderBegin(ByRef folder As Folder, ByVal folderDeleted As Boolean, ByRef items As ArrayList, Optional ByVal mode As String = MODE_EXCHANGE, Optional ByRef checkItems As Hashtable = Nothing) As Hashtable

        If Not initRequest() Then
            Return setResult()
        End If

        ' clean house, just in case
        syncDSAdd = New Hashtable
        ' Each call starts with empty data store lists. sendClientDSUpdates later merges into
        ' whatever these tables hold, so leftovers from a previous folder would otherwise be
        ' returned again.
        syncDSUpdate = New Hashtable
        syncDSDelete = New Hashtable
        ' syncCommit is only cleared here, not created; sendClientDSUpdates creates it on first
        ' use.
        If syncCommit IsNot Nothing Then syncCommit.Clear()


        syncHasFatalErrors = False
        syncFatalErrors = New ArrayList

        ' assign incoming variables to global variables
        syncCurrentFolder = folder
        syncDSFolderDeleted = folderDeleted
        syncDataStoreItems = items
        syncApplicationItems = New ArrayList
        syncTruthItems = New Hashtable
        syncTruthItemsIdx = 0
        syncAppKey = New Hashtable
        syncDSID = New Hashtable
        ' checkItems defaults to Nothing, which disables the data store deletion pass in
        ' syncItems.
        syncDataStoreCheckItems = checkItems

        ' Only these mode strings trigger syncing. Any other mode leaves the tables empty, so the
        ' three lookups below yield Nothing.
        Select Case mode
            Case MODE_EXCHANGE, MODE_EXCHANGE2010, MODE_EXCHANGE2013, MODE_EXCHANGE2016, MODE_GOOGLE, MODE_GOOGLECONTACTS
                syncItems()
            Case Else

        End Select

        ' Each lookup returns the merged ArrayList that sendClientDSUpdates stored under its key.
        ' If syncItems stopped early, the table has no such key and the result carries Nothing.
        addResult("add", syncDSAdd("add"))
        addResult("update", syncDSUpdate("update"))
        addResult("delete", syncDSDelete("delete"))
        Return setResult()

    End Function

    ''' <summary>
    ''' Writes the sync bookkeeping for every truth item collected in syncCommit, one tSyncItem
    ''' statement per item, chosen by its updateAction. syncItems calls it after
    ''' sendClientDSUpdates, because that method is what fills syncCommit.
    ''' </summary>
    Public Function syncFolderAppCommit() As Hashtable

        If Not initRequest() Then
            Return setResult()
        End If

        ' The truth table is replaced by a shallow copy of syncCommit. From here on,
        ' syncTruthItems holds only the commit items (the same TruthItem objects), so anything
        ' that needs the full table must already have run.
        syncTruthItems = syncCommit.Clone()

        Dim truth As TruthItem

        ' returnResult here is whatever sendContactAppUpdates stored last, or getApplicationItems
        ' if that step was skipped. A fatal flag there stops all writes and reports
        ' syncFatalErrors instead.
        If returnResult.ContainsKey("fatalErrors") Then
            syncHasFatalErrors = True
            addError("The local folder could not be synced due to the following errors:")
            For i = 0 To syncFatalErrors.Count - 1
                addError(syncFatalErrors(i))
            Next
            Return setResult()
        End If

        Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()

        While di.MoveNext()
            truth = di.Value

            ' Dispatch by updateAction. Application-side updates rewrite the whole row through
            ' sptSyncItemUpdate, and data store updates only refresh LastSync. Adds write the row
            ' through updateSyncItem. Each delete pair sets one deletion flag, and a folder delete
            ' removes the row.
            Select Case truth.updateAction
                Case Sync.Core.UPDATE_APP_ITEM_UPDATE
                    d.RemoveParameters()
                    d.AddParameter("companyKey", companyKey)
                    d.AddParameter("applicationItemKey", truth.applicationItemKey)
                    d.AddParameter("applicationFolderKey", truth.applicationFolderKey)
                    d.AddParameter("dataStoreItemID", truth.dataStoreItemID)
                    d.AddParameter("dataStoreFolderID", truth.dataStoreFolderID)
                    d.AddParameter("dataStoreDeletion", truth.dataStoreDeletion)
                    d.AddParameter("applicationDeletion", truth.applicationDeletion)
                    d.AddParameter("lastSync", Date.UtcNow)
                    d.AddParameter("uid", truth.uid)
                    d.ExecNonQuery("sptSyncItemUpdate")
                Case Sync.Core.UPDATE_DS_ITEM_UPDATE
                    ' Only the timestamp changes. The row is located by application folder,
                    ' application item and data store ID.
                    execUserData("update tSyncItem set LastSync = '" & Date.UtcNow & "' where ApplicationFolderKey = " & truth.applicationFolderKey.ToString & " and ApplicationItemKey = " & truth.applicationItemKey.ToString & " and DataStoreItemID = '" & sqlText(truth.dataStoreItemID) & "'")
                Case Sync.Core.UPDATE_APP_ITEM_ADD, Sync.Core.UPDATE_DS_ITEM_ADD
                    ' A key of 0 means the application side never produced a record. Instead of
                    ' writing a row that points at nothing, the item is only logged.
                    If truth.applicationItemKey = 0 Then
                        u.logError("ERROR (syncFolderAppCommit) : trying to insert an ApplicationItemKey of 0 (zero) [[parms --> CompanyKey: " & companyKey & " ApplicationItemKey: " & truth.applicationItemKey.ToString & " ApplicationFolderKey: " & truth.applicationFolderKey.ToString & " DataStoreItemID: " & truth.dataStoreItemID & " " & truth.dataStoreFolderID & " DataStoreDeletion: " & truth.dataStoreDeletion.ToString & " ApplicationDeletion: " & truth.applicationDeletion.ToString & " ]]")
                    Else
                        ' Uses the mode given to init, not the mode passed to syncFolderBegin.
                        Select Case application
                            Case MODE_EXCHANGE2010, MODE_EXCHANGE2013, MODE_EXCHANGE2016
                                If syncCurrentFolder.folderType = FOLDER_TYPE_EVENTS Then
                                    ' With no UID on the truth item, the UID is taken from the
                                    ' data store event, which in an events folder is an
                                    ' icsParserEventProperties. Example: truth.uid "" and data
                                    ' store UID "u1" give the calendar row and the sync row the
                                    ' UID "u1".
                                    If truth.uid = "" Then
                                        Dim pr As icsParserEventProperties
                                        pr = truth.dataStoreItem
                                        truth.uid = pr.UID
                                    End If
                                    execUserData("update tCalendar set Exchange2010UID = '" & sqlText(truth.uid.ToString) & "' where CompanyKey = " & companyKey.ToString & " and CalendarKey = " & truth.applicationItemKey.ToString)
                                End If
                            Case Else


                        End Select
                        updateSyncItem(companyKey, truth.applicationItemKey, truth.applicationFolderKey, truth.dataStoreItemID, truth.dataStoreFolderID, truth.dataStoreDeletion, truth.applicationDeletion, truth.uid.ToString)
                    End If

                ' Both cases record that the application copy is gone: ApplicationDeletion becomes
                ' 1 and LastSync is stamped, limited to this company.
                Case Sync.Core.UPDATE_DS_ITEM_DELETE, Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                    execUserData("update tSyncItem set ApplicationDeletion = 1, LastSync = '" & Date.UtcNow & "' where ApplicationFolderKey = " & truth.applicationFolderKey.ToString & " and ApplicationItemKey = " & truth.applicationItemKey.ToString & " and DataStoreItemID = '" & sqlText(truth.dataStoreItemID) & "' and CompanyKey = " & companyKey.ToString)
                ' Mirror case: DataStoreDeletion becomes 1. Later runs then see the data store
                ' side as deleted and classify it ACTION_ITEM_PROCESSED.
                Case Sync.Core.UPDATE_APP_ITEM_DELETE, Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                    execUserData("update tSyncItem set DataStoreDeletion = 1, LastSync = '" & Date.UtcNow & "' where ApplicationFolderKey = " & truth.applicationFolderKey.ToString & " and ApplicationItemKey = " & truth.applicationItemKey.ToString & " and DataStoreItemID = '" & sqlText(truth.dataStoreItemID) & "' and CompanyKey = " & companyKey.ToString)
                Case Sync.Core.UPDATE_FOLDER_DELETE
                    ' Removes the tracking row for this item in the application folder.
                    execUserData("delete tSyncItem where ApplicationFolderKey = " & truth.applicationFolderKey.ToString & " and ApplicationItemKey = " & truth.applicationItemKey.ToString)

            End Select

        End While
        Return setResult()

    End Function


    ''' <summary>
    ''' Parameterised write of one tSyncItem row through sptSyncItemUpdate, shared by both commit
    ''' methods. LastSync is always the current UTC time rather than any value carried on the truth
    ''' item.
    ''' </summary>
    Private Sub updateSyncItem(ByVal cKey As Int64, ByVal itemKey As Int64, ByVal folderKey As Int64, ByVal dsItemID As String, ByVal dsFolderID As String, ByVal dsDeletion As Integer, ByVal appDeletion As Integer, ByVal UID As String)

        d.RemoveParameters()
        d.AddParameter("companyKey", cKey)
        d.AddParameter("applicationItemKey", itemKey)
        d.AddParameter("applicationFolderKey", folderKey)
        d.AddParameter("dataStoreItemID", dsItemID)
        d.AddParameter("dataStoreFolderID", dsFolderID)
        d.AddParameter("dataStoreDeletion", dsDeletion)
        d.AddParameter("applicationDeletion", appDeletion)
        d.AddParameter("lastSync", Date.UtcNow)
        d.AddParameter("uid", UID)

        d.ExecNonQuery("sptSyncItemUpdate")

    End Sub

    ''' <summary>
    ''' Second commit path, for results the client reports back after applying the data store lists.
    ''' The three returned lists replace the local ones and client error lists are appended. Each
    ''' entry of the returned table is then processed as a TruthItem and written to tSyncItem.
    ''' </summary>
    Public Function syncFolderClientCommit(ByRef returnResult As Hashtable) As Hashtable

        If Not initRequest() Then
            Return setResult()
        End If

        ' The parameter shadows the returnResult field, so the field is left untouched here.
        syncDSAdd = returnResult("add")
        syncDSUpdate = returnResult("update")
        syncDSDelete = returnResult("delete")

        Dim truth As TruthItem

        ' Client-side failures become ordinary error messages; they do not stop the commit.
        If returnResult.ContainsKey("addErrors") Then appendErrors(returnResult("addErrors"))
        If returnResult.ContainsKey("updateErrors") Then appendErrors(returnResult("updateErrors"))
        If returnResult.ContainsKey("deleteErrors") Then appendErrors(returnResult("deleteErrors"))

        ' The enumeration below reads each value of this copy as a TruthItem.
        syncTruthItems = returnResult.Clone()

        ' A fatal flag from the client aborts before any write. The messages reported are this
        ' instance's syncFatalErrors.
        If returnResult.ContainsKey("fatalErrors") Then
            syncHasFatalErrors = True
            addError("The local folder could not be synced due to the following errors:")
            For i = 0 To syncFatalErrors.Count - 1
                addError(syncFatalErrors(i))
            Next
            Return setResult()
        End If

        Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()

        While di.MoveNext()
            truth = di.Value

            ' Unlike syncFolderAppCommit, both update kinds rewrite the full row here, including
            ' the UID.
            Select Case truth.updateAction
                Case Sync.Core.UPDATE_APP_ITEM_UPDATE
                    updateSyncItem(companyKey, truth.applicationItemKey, truth.applicationFolderKey, truth.dataStoreItemID, truth.dataStoreFolderID, truth.dataStoreDeletion, truth.applicationDeletion, truth.uid.ToString)
                Case Sync.Core.UPDATE_DS_ITEM_UPDATE
                    updateSyncItem(companyKey, truth.applicationItemKey, truth.applicationFolderKey, truth.dataStoreItemID, truth.dataStoreFolderID, truth.dataStoreDeletion, truth.applicationDeletion, truth.uid.ToString)
                Case Sync.Core.UPDATE_APP_ITEM_ADD, Sync.Core.UPDATE_DS_ITEM_ADD
                    If truth.applicationItemKey = 0 Then
                        u.logError("ERROR (syncFolderClientCommit): trying to insert an ApplicationItemKey of 0 (zero) [[parms --> CompanyKey: " & companyKey & " ApplicationItemKey: " & truth.applicationItemKey.ToString & " ApplicationFolderKey: " & truth.applicationFolderKey.ToString & " DataStoreItemID: " & truth.dataStoreItemID & " " & truth.dataStoreFolderID & " DataStoreDeletion: " & truth.dataStoreDeletion.ToString & " ApplicationDeletion: " & truth.applicationDeletion.ToString & " ]]")
                    Else
                        ' For events, the new UID is first stored on the calendar row in the
                        ' running mode's column: GoogleUID for Google, Exchange2010UID for
                        ' Exchange 2010 and later. Other modes only get the sync row.
                        If syncCurrentFolder.folderType = FOLDER_TYPE_EVENTS Then
                        Select Case Me.application
                            Case MODE_GOOGLE
                                execUserData("update tCalendar set GoogleUID = '" & sqlText(truth.uid.ToString) & "' where CompanyKey = " & companyKey.ToString & " and CalendarKey = " & truth.applicationItemKey.ToString)
                            Case MODE_EXCHANGE2010, MODE_EXCHANGE2013, MODE_EXCHANGE2016
                                execUserData("update tCalendar set Exchange2010UID = '" & sqlText(truth.uid.ToString) & "' where CompanyKey = " & companyKey.ToString & " and CalendarKey = " & truth.applicationItemKey.ToString)
                        End Select
                        End If
                        updateSyncItem(companyKey, truth.applicationItemKey, truth.applicationFolderKey, truth.dataStoreItemID, truth.dataStoreFolderID, truth.dataStoreDeletion, truth.applicationDeletion, truth.uid.ToString)
                    End If

                ' Same deletion flags as in the application-side commit, but LastSync is left
                ' unchanged.
                Case Sync.Core.UPDATE_DS_ITEM_DELETE, Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                    execUserData("update tSyncItem set ApplicationDeletion = 1 where ApplicationFolderKey = " & truth.applicationFolderKey.ToString & " and ApplicationItemKey = " & truth.applicationItemKey.ToString & " and DataStoreItemID = '" & sqlText(truth.dataStoreItemID) & "'  and CompanyKey = " & companyKey.ToString)
                Case Sync.Core.UPDATE_APP_ITEM_DELETE, Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                    execUserData("update tSyncItem set DataStoreDeletion = 1 where ApplicationFolderKey = " & truth.applicationFolderKey.ToString & " and ApplicationItemKey = " & truth.applicationItemKey.ToString & " and DataStoreItemID = '" & sqlText(truth.dataStoreItemID) & "'  and CompanyKey = " & companyKey.ToString)
                Case Sync.Core.UPDATE_FOLDER_DELETE
                    execUserData("delete tSyncItem where ApplicationFolderKey = " & truth.applicationFolderKey.ToString & " and ApplicationItemKey = " & truth.applicationItemKey.ToString & " and CompanyKey = " & companyKey.ToString)
            End Select

        End While

        Return setResult()


    End Function

    ''' <summary>
    ''' Deactivates sync rows for the company, limited to the given folders when any are passed.
    ''' Example: folders with keys 12 and 15 produce "... and ApplicationFolderKey in (12,15)".
    ''' Nothing or an empty list gives an empty join, and every row of the company is set inactive.
    ''' </summary>
    Public Function endSync(ByRef folders As ArrayList, Optional ByVal userKey As Int64 = 0) As Hashtable

        ' The initialization result is not checked, so the update is attempted either way. A
        ' failure lands in errors through execUserData.
        initRequest()
        Dim folderKeys As String = If(folders Is Nothing, "", String.Join(",", folders.Cast(Of Folder).Select(Function(f) f.applicationCMFolderKey)))
        execUserData("update tSyncItem set Active = 0 where CompanyKey = " & companyKey.ToString & If(folderKeys = "", "", " and ApplicationFolderKey in (" & folderKeys & ")"))
        Return setResult()

    End Function

    Public Function dispose() As Hashtable

        initRequest()

        closeConfigDB()
        closeUserDB()

        Return setResult()

    End Function

    ''' <summary>
    ''' Returns the stored connection info under "config" and, under "folders", one Folder per
    ''' tFolder row that has a data store folder ID.
    ''' </summary>
    Public Function getLocalList() As Hashtable

        If Not initRequest() Then
            Return setResult()
        End If

        addResult("config", connectInfo)

        Dim folderList As DataView = getUserData("select * from tFolder where DataStoreFolderID is not null")
        Dim retList As New ArrayList
        Dim localFolder As Folder

        If Not IsNothing(folderList) Then

            For Each row As DataRowView In folderList
                localFolder = New Folder
                With localFolder
                    ' Null columns get defaults: an empty folder ID, an early fixed LastSync (so
                    ' any real timestamp compares as newer), and sync direction 0.
                    .applicationCMFolderKey = OverrideNull(row("ApplicationCMFolderKey"))
                    .dataStoreFolderID = OverrideNull(row("DataStoreFolderID"), "")
                    .folderType = OverrideNull(row("FolderType"))
                    .lastSync = Convert.ToDateTime(OverrideNull(row("LastSync"), "1900-01-01"))
                    ' Direction 0 matches none of the SYNC_DIRECTION constants, so mingleItems
                    ' leaves updateAction untouched for such a folder.
                    .syncDirection = OverrideNull(row("SyncDirection"), 0)
                End With
                retList.Add(localFolder)
            Next

        End If

        addResult("folders", retList)

        Return setResult()

    End Function

    ''' <summary>
    ''' Passes the communications layer's folder list through unchanged under "folderList".
    ''' </summary>
    Public Function getFolders() As Hashtable
        If Not initRequest() Then
            Return setResult()
        End If
        addResult("folderList", appComm.getFolderList())
        Return setResult()

    End Function

    ''' <summary>
    ''' Returns the stored connection info together with the communications layer's server list.
    ''' </summary>
    Public Function getServerList() As Hashtable

        If Not initRequest() Then
            Return setResult()
        End If

        addResult("config", connectInfo)
        addResult("serverList", appComm.getServerList())

        Return setResult()

    End Function


    ''' <summary>
    ''' Create data store item corresponding to the given truth item and add it to the syncTruthItems table passed in
    ''' </summary>
    ''' <param name="tItem">The TruthItem that doesn't have a data store item but should.</param>
    ''' <param name="syncTruthItems">The table of truth items</param>
    Private Sub createDSItemContact(ByVal tItem As TruthItem, ByRef syncTruthItems As Hashtable)
        ' A bare Contact carrying only the two keys is enough here. sendClientDSUpdates puts a
        ' deleted pair's data store object into the data store delete list, and only these keys
        ' identify it.
        Dim newContact As New Contact()
        With newContact
            .applicationItemKey = tItem.applicationItemKey
            .dataStoreItemID = tItem.dataStoreItemID
        End With
        ' The slot is found through syncDSID by data store ID, not by the caller's enumeration
        ' key. When IDs repeat, the first-registered truth item receives the placeholder.
        Dim si As Integer = syncDSID(tItem.dataStoreItemID)
        syncTruthItems(si).dataStoreItem = newContact
    End Sub

    ''' <summary>
    ''' Create data store item corresponding to the given truth item and add it to the syncTruthItems table passed in
    ''' </summary>
    ''' <param name="tItem">The TruthItem that doesn't have a data store item but should.</param>
    ''' <param name="syncTruthItems">The table of truth items</param>
    Private Sub createDSItemEvent(ByVal tItem As TruthItem, ByRef syncTruthItems As Hashtable)
        ' Event counterpart of createDSItemContact: a bare icsParserEventProperties with the two
        ' keys, enough for the data store delete list.
        Dim calEvent As New icsParserEventProperties()
        With calEvent
            .applicationItemKey = tItem.applicationItemKey
            .dataStoreItemID = tItem.dataStoreItemID
        End With
        Dim si As Integer = syncDSID(tItem.dataStoreItemID)
        syncTruthItems(si).dataStoreItem = calEvent
    End Sub

    ''' <summary>
    ''' Create application item corresponding to the given truth item and add it to the syncTruthItems table passed in
    ''' </summary>
    ''' <param name="tItem">The TruthItem that doesn't have an application item but should.</param>
    ''' <param name="syncTruthItems">The table of truth items</param>
    Private Sub createAppItemContact(ByVal tItem As TruthItem, ByRef syncTruthItems As Hashtable)
        ' Placeholder application contact for a pair whose data store copy vanished. When
        ' mingleItems yields UPDATE_APP_ITEM_DELETE, sendContactAppUpdates sends this object to
        ' the application delete list, where only its keys are needed.
        Dim newContact As New Contact()
        With newContact
            .applicationItemKey = tItem.applicationItemKey
            .dataStoreItemID = tItem.dataStoreItemID
        End With
        Dim si As Integer = syncDSID(tItem.dataStoreItemID)
        syncTruthItems(si).applicationItem = newContact
    End Sub

    ''' <summary>
    ''' Create application item corresponding to the given truth item and add it to the syncTruthItems table passed in
    ''' </summary>
    ''' <param name="tItem">The TruthItem that doesn't have an application item but should.</param>
    ''' <param name="syncTruthItems">The table of truth items</param>
    Private Sub createAppItemEvent(ByVal tItem As TruthItem, ByRef syncTruthItems As Hashtable)
        ' Event counterpart of createAppItemContact. The applicationItemKey is what the delete
        ' helpers use to find the calendar row.
        Dim calEvent As New icsParserEventProperties()
        With calEvent
            .applicationItemKey = tItem.applicationItemKey
            .dataStoreItemID = tItem.dataStoreItemID
        End With
        Dim si As Integer = syncDSID(tItem.dataStoreItemID)
        syncTruthItems(si).applicationItem = calEvent
    End Sub

    ''' <summary>
    ''' Core of one folder sync. It loads the folder's tSyncItem rows into the truth table and
    ''' attaches the client's data store items and the application's changed items, matching
    ''' unlinked items by content. It marks items missing from either side as deleted and lets
    ''' mingleItems choose each pair's updateAction. It then pushes application changes, builds the
    ''' data store lists and commits bookkeeping, in that order. Any exception is recorded as an
    ''' error and logged.
    ''' </summary>
    Private Sub syncItems()

        Dim dsItem As ISyncItem
        Dim appItem As ISyncItem
        Dim truth As TruthItem
        Dim dr As DataRowView

        Dim dictCMDeletionAppItemChildren = New Hashtable

        Try

            u.logToFile("   > Run truth database query ", 2, LOG_FILE)

            ' Rows are matched on the application folder key and on a LIKE test of the data store
            ' folder ID, so any stored ID containing the current one matches. A blank ID becomes
            ' '%%' and selects every row of the application folder whose data store folder ID is
            ' not null. The LEFT JOIN brings the calendar start date for event rows.
            Dim dsTruthItemList As DataView = d.ExecuteDataView(CommandType.Text, "SELECT s.*, c.EventStart AS ApplicationItemEventStart FROM tSyncItem s (NOLOCK) LEFT JOIN tCalendar c (NOLOCK) ON s.ApplicationItemKey = c.CalendarKey WHERE DataStoreFolderID like '%" & sqlText(u.OverrideBlank(syncCurrentFolder.dataStoreFolderID.ToString, "")) & "%' AND ApplicationFolderKey = " & syncCurrentFolder.applicationCMFolderKey.ToString)
            mbFirstSync = syncCurrentFolder.firstSync
            If Not IsNothing(dsTruthItemList) Then
                u.logToFile("   > Truth database has results ", 2, LOG_FILE)
                For Each dr In dsTruthItemList

                    truth = New TruthItem()

                    ' Each row becomes a TruthItem with both sync actions at 0, meaning not yet
                    ' classified; the later passes set them.
                    truth.applicationItemKey = OverrideNull(dr.Item("ApplicationItemKey"))
                    truth.applicationFolderKey = OverrideNull(dr.Item("ApplicationFolderKey"))
                    truth.applicationDeletion = OverrideNull(dr.Item("ApplicationDeletion"))
                    ' Rows with no calendar match, such as contact rows, get a start 100 years
                    ' back. They therefore never pass the "start after cutoff" tests in the
                    ' deletion passes.
                    truth.applicationItemEventStart = OverrideNull(dr.Item("ApplicationItemEventStart"), Now.AddYears(-100))
                    truth.applicationSyncAction = 0
                    truth.dataStoreItemID = OverrideNull(dr.Item("DataStoreItemID"))
                    truth.dataStoreFolderID = OverrideNull(dr.Item("DataStoreFolderID"))
                    truth.dataStoreDeletion = OverrideNull(dr.Item("DataStoreDeletion"))
                    truth.dataStoreSyncAction = 0
                    truth.lastSync = OverrideNull(dr.Item("LastSync"))
                    ' Pre-increment makes indices start at 1.
                    syncTruthItemsIdx += 1
                    syncTruthItems.Add(syncTruthItemsIdx, truth)
                    ' Both lookups keep the first index for a key. A second row with the same key
                    ' still sits in the truth table but can only be reached by enumeration.
                    If Not syncAppKey.ContainsKey(truth.applicationItemKey) Then
                        syncAppKey.Add(truth.applicationItemKey, syncTruthItemsIdx)
                    End If
                    If Not syncDSID.ContainsKey(truth.dataStoreItemID) Then
                        syncDSID.Add(truth.dataStoreItemID, syncTruthItemsIdx)
                    End If

                Next dr
            Else
                u.logToFile("   > No results from truth database ", 2, LOG_FILE)
            End If

            ' A deleted data store folder skips all item matching. Every known pair is marked for
            ' folder deletion, and no new items are considered.
            If syncDSFolderDeleted Then
                Dim ti As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
                While ti.MoveNext()
                    truth = ti.Value
                    truth.dataStoreSyncAction = Sync.Core.ACTION_FOLDER_DELETE
                End While
            Else

                u.logToFile("   > Process data store for folder items -> " & syncDataStoreItems.Count, 2, LOG_FILE)

                ' For each client item: relink an orphaned exception if possible, then attach the
                ' item to its truth item. Failing that, try a content match, and fall back to a
                ' new truth item marked ACTION_ITEM_ADD.
                For i = 0 To syncDataStoreItems.Count - 1

                    dsItem = syncDataStoreItems(i)

                    If Not syncDSID.ContainsKey(dsItem.dataStoreItemID) Then

                        ' No sync item tracking this data store item already,
                        ' so perhaps this is a case where the sync item no longer has 
                        ' a data store item ID associated with it, due to a bug or
                        ' imported data.  In any case, see if there is an existing
                        ' sync item that matches up with this new data store item,
                        ' and if so, re-associate them and update the data store item
                        ' ID for the sync item.
                        If dsItem.exchangeInstanceType = 3 Then
                            ' Instance type 3 is what getApplicationItems gives rows with a
                            ' ParentKey above zero. The query looks for a child calendar row with
                            ' the same UID (in either UID column) and the same original start,
                            ' whose sync row sits in this exact data store folder. If one is
                            ' found, that sync row is moved over to the new data store ID.
                            Dim stSql As String = ""

                            Dim tsSql1 As String = ""
                            tsSql1 = "SELECT" & vbTab & "s.* "
                            tsSql1 &= "FROM" & vbTab & "tCalendar c (NOLOCK) INNER JOIN tSyncItem s (NOLOCK) ON c.CalendarKey = s.ApplicationItemKey "
                            tsSql1 &= "WHERE (c.ParentKey > 0)"
                            tsSql1 &= "        AND (c.UID = '" & sqlText(syncDataStoreItems(i).UID) & "' or c.Exchange2010UID = '" & sqlText(syncDataStoreItems(i).UID) & "')"
                            tsSql1 &= "        AND c.OriginalStart = '" & sqlText(syncDataStoreItems(i).OriginalStart) & "'"
                            tsSql1 &= "        AND s.DataStoreFolderID = '" & sqlText(syncCurrentFolder.dataStoreFolderID.ToString) & "'"

                            ' ExecuteDataRow yields Nothing when no row qualifies, which skips the
                            ' relink.
                            Dim dr1 As DataRow = d.ExecuteDataRow(CommandType.Text, tsSql1)

                            'run query for sync item 
                            If Not IsNothing(dr1) Then
                                'get the app key for item 
                                dsItem.applicationItemKey = dr1("ApplicationItemKey")
                                'get the sync item for the corresponding ds item id based on the appkey 
                                Dim iDx As Integer = syncDSID(dr1("DataStoreItemID"))
                                'remove dsID from hash and then add the update dsID from truth 
                                syncDSID.Remove(dr1("DataStoreItemID"))
                                ' The truth index registered under the old data store ID is
                                ' re-registered under the new one, so the lookup below finds this
                                ' item.
                                syncDSID.Add(dsItem.dataStoreItemID, iDx)

                                'remove the dataStoreItem from the truth table 
                                dsTruthItemList.RowFilter = "dataStoreItemID='" & sqlText(dr1("DataStoreItemID").ToString) & "'"
                                If dsTruthItemList.Count > 0 Then
                                    dsTruthItemList(0).Row("DataStoreItemID") = dsItem.dataStoreItemID
                                    dsTruthItemList.RowFilter = ""
                                    ' The replacement is stored under the same index iDx, so any
                                    ' syncAppKey entries pointing at that index stay valid.
                                    syncTruthItems.Remove(iDx)
                                    dsTruthItemList.RowFilter = "dataStoreItemID='" & sqlText(dsItem.dataStoreItemID) & "'"
                                    Dim ti As New TruthItem()
                                    ti.applicationItemKey = OverrideNull(dsTruthItemList(0).Row("ApplicationItemKey"))
                                    ti.applicationFolderKey = OverrideNull(dsTruthItemList(0).Row("ApplicationFolderKey"))
                                    ti.applicationDeletion = OverrideNull(dsTruthItemList(0).Row("ApplicationDeletion"))
                                    ti.applicationSyncAction = 0
                                    ti.dataStoreItemID = OverrideNull(dsTruthItemList(0).Row("DataStoreItemID"))
                                    ti.dataStoreFolderID = OverrideNull(dsTruthItemList(0).Row("DataStoreFolderID"))
                                    ti.dataStoreDeletion = OverrideNull(dsTruthItemList(0).Row("DataStoreDeletion"))
                                    ti.dataStoreSyncAction = 0
                                    ti.lastSync = OverrideNull(dsTruthItemList(0).Row("LastSync"))
                                    syncTruthItems.Add(iDx, ti)
                                    ' Filter cleared so the view is whole again.
                                    dsTruthItemList.RowFilter = ""

                                    'update db 
                                    stSql = "UPDATE tSyncItem "
                                    ' Persists the new data store ID on the company's row for this
                                    ' application item and folder, so the next run finds it
                                    ' directly.
                                    stSql &= " SET DataStoreItemID = '" & sqlText(dsItem.dataStoreItemID) & "'"
                                    stSql &= " WHERE CompanyKey = " & companyKey
                                    stSql &= " AND ApplicationItemKey = " & dsItem.applicationItemKey
                                    stSql &= " AND ApplicationFolderKey = " & syncCurrentFolder.applicationCMFolderKey.ToString
                                    d.ExecNonQuery(CommandType.Text, stSql)
                                Else
                                    ' The loaded view has no row with the old ID, so only the
                                    ' filter is reset; syncDSID was already re-keyed above.
                                    dsTruthItemList.RowFilter = ""
                                End If 'If dsTruthItemList.Count > 0 Then

                            End If 'If Not IsNothing(dr1) Then

                        End If 'If dsItem.exchangeInstanceType = 3 Then

                    End If 'If Not syncDSID.ContainsKey(dsItem.dataStoreItemID) Then

                    ' A known item takes the truth's application key. Its data store action is
                    ' ACTION_ITEM_PROCESSED when the data store side is already flagged deleted or
                    ' the item is unchanged. It is ACTION_ITEM_UPDATE when the item's lastSync is
                    ' later than the stored one. Example: stored 10:00 and item 10:05 give an
                    ' update; item 09:55 gives processed.
                    If syncDSID.ContainsKey(dsItem.dataStoreItemID) Then
                        truth = syncTruthItems(syncDSID(dsItem.dataStoreItemID))
                        dsItem.applicationItemKey = truth.applicationItemKey
                        truth.dataStoreItem = dsItem
                        If (truth.dataStoreDeletion = 1) Then
                            truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                        ElseIf dsItem.lastSync > truth.lastSync Then
                            truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                        Else
                            truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                        End If
                    Else
                        ' Unknown items first try a content match against what is already tracked.
                        ' Contacts use matchContact; events use matchEventDS, which may link the
                        ' item to an existing calendar row or return True to skip it. Only when
                        ' neither matches is a new truth item marked for add.
                        Select Case syncCurrentFolder.folderType
                            Case Sync.Core.FOLDER_TYPE_CONTACTS
                                If Not matchContact(dsItem) Then
                                    addDSTruthItem(truth, dsItem)
                                End If
                            Case Sync.Core.FOLDER_TYPE_EVENTS
                                If Not matchEventDS(dsItem) Then
                                    addDSTruthItem(truth, dsItem)
                                End If
                        End Select
                    End If
                Next

                ' Data store deletion pass. With a check list present, any tracked item whose data
                ' store ID is not listed is considered gone from the data store.
                Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
                While di.MoveNext()

                    truth = di.Value

                    If syncDataStoreCheckItems IsNot Nothing AndAlso syncDataStoreCheckItems.ContainsKey(truth.dataStoreItemID) = False Then
                        ' Items already flagged deleted on the data store side are left alone.
                        If truth.dataStoreDeletion = 0 Then

                            Select Case syncCurrentFolder.folderType

                                Case Sync.Core.FOLDER_TYPE_CONTACTS
                                    'Contact Logic
                                    If truth.applicationItem Is Nothing Then createAppItemContact(truth, syncTruthItems)
                                    ' A missing application object is replaced by a placeholder so
                                    ' the delete can be sent later. The preference then picks a
                                    ' real delete or a mark-delete.
                                    If syncDeleteContacts Then
                                        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_DELETE
                                    Else
                                        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_MARK_DELETE
                                    End If

                                Case Sync.Core.FOLDER_TYPE_EVENTS
                                    'Event Logic
                                    If truth.applicationItem Is Nothing Then createAppItemEvent(truth, syncTruthItems)
                                    ' Outside the first sync, an event is only deleted when a data
                                    ' store object was attached this run or its application start
                                    ' lies after a cutoff.
                                    If Not mbFirstSync Then
                                        Dim appEvent As icsParserEventProperties = CType(truth.dataStoreItem, icsParserEventProperties)
                                        Dim Timeframe As Date
                                        ' The cutoff comes from the folder. With "Days",
                                        ' deleteTimeframe days are added to now. Otherwise
                                        ' deleteTimeframe months are added, with -4 and lower
                                        ' clamped to three months back. Examples: -30 with Days
                                        ' gives now minus 30 days; -6 months gives now minus 3
                                        ' months; -2 gives now minus 2 months.
                                        If syncCurrentFolder.deleteMonthsOrDays = "Days" Then
                                            Timeframe = Now.AddDays(syncCurrentFolder.deleteTimeframe)
                                        Else
                                            If syncCurrentFolder.deleteTimeframe > -4 Then
                                                Timeframe = Now.AddMonths(syncCurrentFolder.deleteTimeframe)
                                            Else
                                                Timeframe = Now.AddMonths(-3)
                                            End If
                                        End If

                                        ' Or evaluates both sides. An event with no data store
                                        ' object this run and a start on or before the cutoff is
                                        ' kept as ACTION_ITEM_PROCESSED. Example: with a cutoff
                                        ' three months back, an event that started five months ago
                                        ' is not deleted.
                                        If appEvent IsNot Nothing Or (truth.applicationItemEventStart > Timeframe) Then
                                            If syncDeleteEvents Then
                                                ' An add or update already chosen for this item wins
                                                ' over the deletion.
                                                If truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_ADD And truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_UPDATE Then
                                                    truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_DELETE
                                                End If
                                            Else
                                                If truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_ADD And truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_UPDATE Then
                                                    truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_MARK_DELETE
                                                End If
                                            End If
                                        Else
                                            truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                                        End If
                                    Else
                                        ' On the first sync the window is skipped and the
                                        ' preference alone decides, again without overriding an
                                        ' add or update.
                                        If syncDeleteEvents Then
                                            If truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_ADD And truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_UPDATE Then
                                                truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_DELETE
                                            End If
                                        Else
                                            If truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_ADD And truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_UPDATE Then
                                                truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_MARK_DELETE
                                            End If
                                        End If

                                    End If

                            End Select
                        End If
                    ElseIf (truth.dataStoreItemID.Length > 0 And truth.dataStoreSyncAction = 0) Or truth.dataStoreDeletion = 1 Then
                        ' Settled as processed: items still present on the data store side (or
                        ' with no check list) that have an ID and no action yet, plus items
                        ' already flagged deleted.
                        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                    End If
                End While

            End If

            u.logToFile("   > Get application items ", 2, LOG_FILE)

            ' Fetches the application items changed since the folder's lastSync. Any error there
            ' ends the sync before mingling, leaving the data store lists empty.
            returnResult = getApplicationItems(syncCurrentFolder)

            If returnErrors() Then Exit Sub

            syncApplicationItems = returnResult("items")

            If returnResult.Count = 0 Then
                Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
                While di.MoveNext()
                    truth = CType(di.Value, TruthItem)
                    truth.applicationSyncAction = Sync.Core.ACTION_ITEM_ADD
                End While
            ElseIf returnResult("folderDeleted") = True Then
                Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
                While di.MoveNext()
                    truth = CType(di.Value, TruthItem)
                    truth.applicationSyncAction = Sync.Core.ACTION_FOLDER_DELETE
                End While
            Else

                u.logToFile("   > Process application items -> " & syncApplicationItems.Count, 2, LOG_FILE)

                ' Application pass. A known key attaches the item using the same
                ' newer-than-lastSync rule as the data store side. An unknown key tries a content
                ' match; otherwise it becomes a new truth item marked ACTION_ITEM_ADD with an
                ' empty data store ID.
                For i = 0 To syncApplicationItems.Count - 1

                    appItem = syncApplicationItems(i)

                    If syncAppKey.ContainsKey(appItem.applicationItemKey) Then
                        truth = syncTruthItems(syncAppKey(appItem.applicationItemKey))
                        truth.applicationItem = appItem
                        If truth.applicationDeletion = 1 Then
                            truth.applicationSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                        ElseIf appItem.lastSync > truth.lastSync Then
                            truth.applicationSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                        Else
                            truth.applicationSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                        End If
                    Else
                        ' matchItem is called without the data store flag, so events go to
                        ' matchEvent and contacts to matchContact.
                        If Not matchItem(appItem) Then

                            truth = New TruthItem()
                            truth.applicationItemKey = appItem.applicationItemKey
                            truth.applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
                            truth.applicationDeletion = 0
                            truth.applicationSyncAction = Sync.Core.ACTION_ITEM_ADD
                            truth.applicationItem = appItem
                            truth.dataStoreItemID = ""
                            truth.dataStoreFolderID = syncCurrentFolder.dataStoreFolderID
                            truth.dataStoreDeletion = 0
                            truth.dataStoreSyncAction = 0
                            ' The same early sentinel used by addDSTruthItem and matchEventDS. The
                            ' event deletion pass below treats a pair whose lastSync is not later
                            ' than this as never synced.
                            truth.lastSync = New Date(1901, 1, 1)
                            syncTruthItemsIdx += 1
                            syncTruthItems.Add(syncTruthItemsIdx, truth)
                            syncAppKey.Add(truth.applicationItemKey, syncTruthItemsIdx)

                        End If

                    End If

                Next

                ' Loads every live application key regardless of modification date. A tracked key
                ' missing from this table means the application item was deleted. A failure here
                ' is reported under "errors" and ends the sync.
                Dim re As Hashtable = getAppItemsCheckForDeletes(syncCurrentFolder)
                If re.ContainsKey("errors") Then
                    appendErrors(re("errors"))
                    Exit Sub
                End If

                Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
                While di.MoveNext()

                    truth = di.Value

                    ' The key is not among the live application items.
                    If Not re.ContainsKey(truth.applicationItemKey) Then
                        ' A key of 0 marks a pair the application has not created yet, such as one
                        ' from addDSTruthItem. It is not a deletion and is settled as processed.
                        ' With direction BOTH and a data store action of ACTION_ITEM_ADD,
                        ' mingleItems then yields UPDATE_APP_ITEM_ADD.
                        If u.OverrideBlank(truth.applicationItemKey, 0, "") <> 0 Then
                            If truth.applicationDeletion = 0 Then

                                Select Case syncCurrentFolder.folderType

                                    Case Sync.Core.FOLDER_TYPE_CONTACTS
                                        'Contact Logic
                                        If truth.dataStoreItem Is Nothing Then createDSItemContact(truth, syncTruthItems)
                                        ' Contacts: a placeholder data store object is created if
                                        ' needed, then the preference picks delete or mark-delete.
                                        If syncDeleteContacts Then
                                            truth.applicationSyncAction = Sync.Core.ACTION_ITEM_DELETE
                                        Else
                                            truth.applicationSyncAction = Sync.Core.ACTION_ITEM_MARK_DELETE
                                        End If

                                    Case Sync.Core.FOLDER_TYPE_EVENTS
                                        'Event Logic
                                        If u.OverrideBlank(truth.lastSync, New Date(1901, 1, 1), "") > New Date(1901, 1, 1) Then
                                            If truth.dataStoreItem Is Nothing Then createDSItemEvent(truth, syncTruthItems)
                                            ' Outside the first sync, the application side uses a
                                            ' fixed three-month window instead of the folder's
                                            ' timeframe setting.
                                            If Not mbFirstSync Then
                                                Dim appEvent As icsParserEventProperties = CType(truth.dataStoreItem, icsParserEventProperties)
                                                If appEvent IsNot Nothing Or (truth.applicationItemEventStart > Now.AddMonths(-3)) Then
                                                    If syncDeleteEvents Then
                                                        truth.applicationSyncAction = Sync.Core.ACTION_ITEM_DELETE
                                                    Else
                                                        truth.applicationSyncAction = Sync.Core.ACTION_ITEM_MARK_DELETE
                                                    End If
                                                Else
                                                    truth.applicationSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                                                End If
                                            Else
                                                If syncDeleteEvents Then
                                                    If truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_ADD And truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_UPDATE Then
                                                        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_DELETE
                                                    End If
                                                Else
                                                    If truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_ADD And truth.dataStoreSyncAction <> Sync.Core.ACTION_ITEM_UPDATE Then
                                                        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_MARK_DELETE
                                                    End If
                                                End If

                                            End If
                                        End If
                                End Select
                            ElseIf truth.applicationDeletion = 1 Then
                                truth.applicationSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                            End If

                        Else
                            truth.applicationSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                        End If
                    ElseIf (truth.applicationItemKey > 0 And truth.applicationSyncAction = 0) Or truth.applicationDeletion = 1 Then
                        ' Settled as processed: live application items with a key and no action
                        ' yet, plus items flagged deleted in the application.
                        truth.applicationSyncAction = Sync.Core.ACTION_ITEM_PROCESSED
                    End If
                End While

            End If

            If syncApplicationItems Is Nothing Then
                u.logToFile("   > before mingle.  syncAppItems 0 ", 2, LOG_FILE)
            Else
                u.logToFile("   > Process mingle items " & syncApplicationItems.Count, 2, LOG_FILE)
            End If

            ' By now every truth item has both side actions, and mingleItems turns each pair into
            ' one updateAction.
            mingleItems()

            u.logToFile("   > Process send contact app updates ", 2, LOG_FILE)

            ' Changes flow into the application only when the folder syncs both ways or from the
            ' data store to the application. A fatal result from that push ends the sync before
            ' any data store list is built.
            Select Case syncCurrentFolder.syncDirection
                Case Sync.Core.SYNC_DIRECTION_BOTH, Sync.Core.SYNC_DIRECTION_DATASTORE_TO_APP
                    sendContactAppUpdates()
                    If syncHasFatalErrors Then
                        Exit Sub
                    End If
            End Select
            u.logToFile("   > Process send client ds updates ", 2, LOG_FILE)

            ' Always builds the data store lists and fills syncCommit, which the next step needs.
            sendClientDSUpdates()

            u.logToFile("   > Process folder app commits ", 2, LOG_FILE)

            ' Writes bookkeeping for the items sendClientDSUpdates placed in syncCommit, which
            ' also replaces syncTruthItems with that subset.
            syncFolderAppCommit()

            ' Exception cleanup runs on every Google sync. For the Exchange 2010 and later modes
            ' it runs only when the folder reports a client version of at least 2029.
            If application = MODE_GOOGLE Then
                syncExceptionCleanup()
            Else
                If syncCurrentFolder.clientVersion >= 2029 Then
                    If application = MODE_EXCHANGE2010 Or _
                       application = MODE_EXCHANGE2013 Or _
                       application = MODE_EXCHANGE2016 Then
                        syncExceptionCleanup()
                    End If
                End If
            End If

        Catch ex As Exception
            ' The message goes to the caller's error list. dsItem and appItem are logged to show
            ' which item was being processed, guarded because either may still be Nothing.
            addError(ex.Message)
            u.logToFile("Core.syncItems exception -->" + ex.Message, 1, LOG_FILE)
            u.logToFile("dsItem -->" & If(dsItem Is Nothing, "", dsItem.dataStoreItemID), 1, LOG_FILE)
            u.logToFile("appItem -->" & If(appItem Is Nothing, "", appItem.applicationItemKey), 1, LOG_FILE)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the stored exceptions of the events gathered in exceptionCleanup through
    ''' sptCalendarDeleteExceptions. Keys in exceptionEventParentChild are skipped; that table holds
    ''' parents whose exception items were added to the data store list in this run.
    ''' </summary>
    Private Sub syncExceptionCleanup()

        Dim acId As Int64
        Dim di As IDictionaryEnumerator = exceptionCleanup.GetEnumerator()
        While di.MoveNext()
            acId = di.Value
            If Not exceptionEventParentChild.ContainsKey(acId) Then
                d.RemoveParameters()
                d.AddParameter("@CalendarKey", acId)
                d.AddParameter("@UserKey", userKey)
                d.AddParameter("@Application", application)
                d.ExecNonQuery("sptCalendarDeleteExceptions")
            End If
        End While

    End Sub

    ''' <summary>
    ''' Add given data store item as a truth item if there is no corresponding truth item.
    ''' </summary>
    ''' <param name="truth">The truth item or nothing</param>
    ''' <param name="dsItem">The data store item, associated or unassociated with the truth item</param>
    Private Sub addDSTruthItem(ByRef truth As TruthItem, ByRef dsItem As ISyncItem)
        ' The ByRef parameter is replaced with the new item, so the caller's variable refers to it
        ' afterwards. The pair starts with application key 0, ACTION_ITEM_ADD on the data store
        ' side, and the early sentinel lastSync. The caller has already checked that the ID is not
        ' in syncDSID.
        truth = New TruthItem()
        truth.applicationItemKey = 0
        truth.applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
        truth.applicationDeletion = 0
        truth.applicationSyncAction = 0
        truth.dataStoreItemID = dsItem.dataStoreItemID
        truth.dataStoreFolderID = syncCurrentFolder.dataStoreFolderID
        truth.dataStoreDeletion = 0
        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_ADD
        truth.dataStoreItem = dsItem
        truth.lastSync = New Date(1901, 1, 1)
        syncTruthItemsIdx += 1
        syncTruthItems.Add(syncTruthItemsIdx, truth)
        syncDSID.Add(truth.dataStoreItemID, syncTruthItemsIdx)
    End Sub

    ''' <summary>
    ''' Try to match up application item with existing item in sync items.
    ''' </summary>
    ''' <param name="item">The item to try to match.</param>
    ''' <param name="isDataStoreCheck">True if the item is a data store item, false if an application item.</param>
    ''' <returns>True if found a match, false otherwise.</returns>
    Private Function matchItem(ByRef item As ISyncItem, Optional ByVal isDataStoreCheck As Boolean = False) As Boolean
        ' Dispatches by folder type. For any other type, Nothing is returned, which converts to
        ' False and so counts as no match.
        Select Case syncCurrentFolder.folderType
            Case Sync.Core.FOLDER_TYPE_CONTACTS
                'contact logic
                Return matchContact(item)
            Case Sync.Core.FOLDER_TYPE_EVENTS
                'Event Logic
                If isDataStoreCheck Then
                    Return matchEventDS(item)
                Else
                    Return matchEvent(item)
                End If
        End Select
        Return Nothing
    End Function

    'Try to match up app contact with existing contact in sync items.  If match, set app contact info in truth item and return true
    Private Function matchContact(ByRef appContact As Contact) As Boolean

        Dim truth As TruthItem
        Dim dsItem As Contact
        Dim nameMatches As New ArrayList
        Dim emailMatches As New ArrayList
        Dim phoneMatches As New ArrayList

        'get array list of name matches
        Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
        While di.MoveNext()
            truth = di.Value
            dsItem = truth.dataStoreItem
            If Not dsItem Is Nothing Then
                ' Blank substitution is applied only to the data store side; the application
                ' values are trimmed directly.
                If (appContact.lastName.Trim.ToLower = u.OverrideBlank(dsItem.lastName).Trim.ToLower) _
                    And (appContact.firstName.Trim.ToLower = u.OverrideBlank(dsItem.firstName).Trim.ToLower) Then
                    nameMatches.Add(truth)
                End If
            End If
        End While

        Select Case nameMatches.Count

            Case 0

                'get array list of email matches
                Dim di2 As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
                While di2.MoveNext()
                    truth = di2.Value
                    dsItem = truth.dataStoreItem
                    If Not dsItem Is Nothing Then
                        ' A blank application email never matches here, so contacts without an
                        ' email cannot be linked by this step.
                        If (appContact.email.Trim.ToLower = dsItem.email.Trim.ToLower) And (appContact.email <> "") Then
                            emailMatches.Add(truth)
                        End If
                    End If
                End While

                Select Case emailMatches.Count
                    Case 0
                        Return False
                    Case 1
                        ' Example: no tracked contact shares the name, but exactly one shares the
                        ' email, so that pair is linked.
                        truth = emailMatches(0)
                        truth.applicationItemKey = appContact.applicationItemKey
                        truth.applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
                        truth.applicationDeletion = 0
                        truth.applicationSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                        truth.applicationItem = appContact
                        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                        Return True
                    Case Else
                        Return False
                End Select


            Case 1
                ' Exactly one name hit links without further checks, even if the emails differ.
                truth = nameMatches(0)
                truth.applicationItemKey = appContact.applicationItemKey
                truth.applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
                truth.applicationDeletion = 0
                truth.applicationSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                truth.applicationItem = appContact
                truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                Return True

            Case Else

                'multiple name matches, so try to find email match
                For i As Int16 = 0 To nameMatches.Count - 1
                    ' Unlike the zero-name case, blank emails are not excluded here. Two name
                    ' matches with blank emails on both sides both survive this step.
                    truth = nameMatches(i)
                    dsItem = truth.dataStoreItem

                    If Not dsItem Is Nothing Then
                        If appContact.email.Trim.ToLower = dsItem.email.Trim.ToLower Then
                            emailMatches.Add(truth)
                        End If
                    End If
                Next

                Select Case emailMatches.Count
                    Case 0
                        Return False
                    Case 1
                        truth = emailMatches(0)
                        truth.applicationItemKey = appContact.applicationItemKey
                        truth.applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
                        truth.applicationDeletion = 0
                        truth.applicationSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                        truth.applicationItem = appContact
                        truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                        Return True
                    Case Else

                        'multiple email matches, so try to find phone match

                        For i As Int16 = 0 To emailMatches.Count - 1
                            truth = emailMatches(i)
                            dsItem = truth.dataStoreItem
                            If Not dsItem Is Nothing Then
                                ' Business phone is compared exactly, without trimming or case
                                ' folding.
                                If appContact.businessPhone = dsItem.businessPhone Then
                                    phoneMatches.Add(truth)
                                End If
                            End If
                        Next

                        Select Case phoneMatches.Count
                            Case 0
                                Return False
                            Case 1
                                truth = phoneMatches(0)
                                truth.applicationItemKey = appContact.applicationItemKey
                                truth.applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
                                truth.applicationDeletion = 0
                                truth.applicationSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                                truth.applicationItem = appContact
                                truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                                Return True
                            Case Else
                                Return False
                        End Select

                End Select

        End Select
    End Function

    'Try to match up DS event with existing event in sync items.  If match, set DS event info in truth item and return true
    Private Function matchEventDS(ByRef calendarEvent As icsParserEventProperties) As Boolean

        Dim truth As TruthItem
        Dim dsEvent As icsParserEventProperties
        Dim dtMatches As New ArrayList
        Dim subjMatches As New ArrayList
        Dim otherMatches As New ArrayList

        ' Asks the calendar layer for an application event matching this data store event's
        ' values. On a hit, the existing sync row for that calendar key is checked. If a check
        ' list exists, that row's ID is absent from it, and it differs from this item's ID, True
        ' is returned without creating anything, so the caller neither links nor adds the item.
        ' Otherwise a new truth item links the calendar key to this item with ACTION_ITEM_UPDATE.
        Dim calSync = New CalendarSync(userKey, companyKey, application, 35)
        Dim syncEvent As CalendarSyncEvent

        ' A folder key of 0 is filled in with the current application folder before the lookup.
        If calendarEvent.userCMFolderKey = 0 Then calendarEvent.userCMFolderKey = syncCurrentFolder.applicationCMFolderKey
        syncEvent = calSync.getEventByParms(calendarEvent)

        If syncEvent.eventData.Count > 0 Then
            d.RemoveParameters()
            ' Looks up the sync row already tracking that calendar key in this folder; a blank key
            ' becomes 0.
            Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "SELECT * FROM tSyncItem (NOLOCK) WHERE ApplicationFolderKey = " & syncCurrentFolder.applicationCMFolderKey & " AND ApplicationItemKey = " & u.OverrideBlank(syncEvent.calendarKey, 0, ""))
            If d.Populated Then
                'check if the datastore item is in the check list 
                If dr.Table.Rows.Count > 0 Then
                    If syncDataStoreCheckItems IsNot Nothing AndAlso syncDataStoreCheckItems.ContainsKey(dr("DataStoreItemID")) = False Then
                        If calendarEvent.dataStoreItemID <> dr("DataStoreItemID") Then
                            'don't insert the data store appointment 
                            Return True
                        End If
                    End If
                End If
            End If

            ' Only syncDSID learns the new index; syncAppKey gets no entry for this calendar key
            ' here.
            truth = New TruthItem()
            truth.applicationItemKey = u.OverrideBlank(syncEvent.calendarKey, 0, "")
            truth.applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
            truth.applicationDeletion = 0
            truth.dataStoreItemID = calendarEvent.dataStoreItemID
            truth.dataStoreFolderID = syncCurrentFolder.dataStoreFolderID
            truth.dataStoreDeletion = 0
            truth.dataStoreSyncAction = 0
            truth.dataStoreItem = calendarEvent
            truth.dataStoreSyncAction = Sync.Core.ACTION_ITEM_UPDATE
            truth.lastSync = New Date(1901, 1, 1)
            syncTruthItemsIdx += 1
            syncTruthItems.Add(syncTruthItemsIdx, truth)
            syncDSID.Add(truth.dataStoreItemID, syncTruthItemsIdx)
            Return True
        Else
            Return False
        End If

    End Function

    'Try to match up app event with existing event in sync items.  If match, set app event info in truth item and return true
    Private Function matchEvent(ByRef calendarEvent As icsParserEventProperties) As Boolean

        Dim truth As TruthItem
        Dim dsEvent As icsParserEventProperties
        Dim dtMatches As New ArrayList
        Dim subjMatches As New ArrayList
        Dim otherMatches As New ArrayList
        Dim foundItemKey As New ArrayList

        'get array list of name matches
        Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
        ' Collects every truth item whose attached data store event has the same subject (trimmed,
        ' case-insensitive) and either the same start and end, or is all-day on both sides with
        ' the same start. Example: two all-day events starting the same day match even with
        ' different ends, while timed events whose ends differ by a minute do not.
        While di.MoveNext()
            truth = di.Value
            dsEvent = truth.dataStoreItem
            If Not dsEvent Is Nothing Then
                If calendarEvent.subject.Trim.ToLower = dsEvent.subject.Trim.ToLower Then
                    'the following line was added because the sync engine was causing duplicate events though outlook ot DORLEMEX 
                    ' example.. when you edit a date and time.. outlook saves the original one and creates a new one with a new date and time 
                    If ((calendarEvent.eventStart = dsEvent.eventStart) And (calendarEvent.eventEnd = dsEvent.eventEnd)) Or ((calendarEvent.allDay = 1) And (dsEvent.allDay = 1) And (calendarEvent.eventStart = dsEvent.eventStart)) Then
                        ' was putting duplicate events on DORLEMEX because the original would match the existing one but then it would add in a new one with the edited time 
                        dtMatches.Add(truth)
                        ' The table key is kept separately because the truth variable is
                        ' overwritten on each loop step.
                        foundItemKey.Add(di.Key)
                    End If
                End If
            End If
        End While

        ' Only a unique hit links: the application item and key are written onto that truth item,
        ' and both sides are marked ACTION_ITEM_UPDATE. Zero or several hits return False, and the
        ' caller then creates a new add.
        Select Case dtMatches.Count
            Case 0
                Return False
            Case 1

                syncTruthItems(foundItemKey(0)).applicationItemKey = calendarEvent.applicationItemKey
                syncTruthItems(foundItemKey(0)).applicationFolderKey = syncCurrentFolder.applicationCMFolderKey
                syncTruthItems(foundItemKey(0)).applicationDeletion = 0
                syncTruthItems(foundItemKey(0)).applicationSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                syncTruthItems(foundItemKey(0)).applicationItem = calendarEvent
                syncTruthItems(foundItemKey(0)).dataStoreSyncAction = Sync.Core.ACTION_ITEM_UPDATE
                Return True

            Case Else
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Turns each truth item's two side actions into one updateAction. A folder delete on either
    ''' side wins. Otherwise the folder's syncDirection chooses the rule set. With BOTH, the
    ''' application action leads and the data store action decides the rest. The one-way directions
    ''' only change the target side and downgrade source deletes into mark-deletes. Some branches
    ''' also copy fields between the two objects.
    ''' </summary>
    Private Sub mingleItems()

        Dim dsItem As ISyncItem
        Dim appItem As ISyncItem
        Dim truth As TruthItem

        Try

            ' detect changes for each truth table item
            '------------------------------------------
            Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()

            While di.MoveNext()
                truth = di.Value
                dsItem = truth.dataStoreItem
                appItem = truth.applicationItem
                ' Or evaluates both sides; either flag produces UPDATE_FOLDER_DELETE.
                If truth.applicationSyncAction = Sync.Core.ACTION_FOLDER_DELETE Or truth.dataStoreSyncAction = Sync.Core.ACTION_FOLDER_DELETE Then
                    truth.updateAction = Sync.Core.UPDATE_FOLDER_DELETE
                Else
                    Select Case syncCurrentFolder.syncDirection
                        Case Sync.Core.SYNC_DIRECTION_BOTH
                            Select Case truth.applicationSyncAction
                                ' An application mark-delete stays an application-side bookkeeping
                                ' change, while a real application delete becomes a data store
                                ' delete.
                                Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                    truth.updateAction = Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                                Case Sync.Core.ACTION_ITEM_DELETE
                                    truth.updateAction = Sync.Core.UPDATE_DS_ITEM_DELETE
                                Case Sync.Core.ACTION_ITEM_ADD
                                    ' An add with application key 0 is an item to create in the
                                    ' application. With a key, it is an application item to create
                                    ' on the data store.
                                    If truth.applicationItemKey = 0 Then
                                        truth.updateAction = Sync.Core.UPDATE_APP_ITEM_ADD
                                    Else
                                        truth.updateAction = Sync.Core.UPDATE_DS_ITEM_ADD
                                    End If

                                Case Sync.Core.ACTION_ITEM_UPDATE
                                    ' The application side changed or was linked, so the data
                                    ' store action decides. For an add or update, the newer
                                    ' lastSync wins.
                                    Select Case truth.dataStoreSyncAction
                                        Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_DELETE
                                        Case Sync.Core.ACTION_ITEM_ADD
                                            ' Ties go to the application update. syncItemFields
                                            ' then copies field by field from the side whose
                                            ' lastSync is at least as late, with the application
                                            ' winning a tie.
                                            If appItem.lastSync > dsItem.lastSync Then
                                                truth.updateAction = Sync.Core.UPDATE_DS_ITEM_UPDATE
                                            Else
                                                truth.updateAction = Sync.Core.UPDATE_APP_ITEM_UPDATE
                                            End If
                                            syncItemFields(truth)
                                        Case Sync.Core.ACTION_ITEM_UPDATE
                                            ' Both sides changed. Example: application at 10:05
                                            ' and data store at 10:00 give UPDATE_DS_ITEM_UPDATE,
                                            ' with the application fields pushed over. Equal times
                                            ' give UPDATE_APP_ITEM_UPDATE. preserveData first
                                            ' fills blank data store fields from the application,
                                            ' then syncItemFields, which favours the application
                                            ' on a tie, copies the application values over as
                                            ' well.
                                            If appItem.lastSync > dsItem.lastSync Then
                                                truth.updateAction = Sync.Core.UPDATE_DS_ITEM_UPDATE
                                                pushItemFieldsAppDS(truth)
                                            Else
                                                truth.updateAction = Sync.Core.UPDATE_APP_ITEM_UPDATE
                                                preserveData(truth)
                                            End If
                                            syncItemFields(truth)
                                        ' Only the application changed: a data store update, with
                                        ' the application fields pushed over.
                                        Case Sync.Core.ACTION_ITEM_PROCESSED
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_UPDATE
                                            pushItemFieldsAppDS(truth)
                                    End Select

                                Case Sync.Core.ACTION_ITEM_PROCESSED
                                    ' The application side is unchanged, so the data store action
                                    ' alone decides. A new or changed data store item is copied
                                    ' into the application object.
                                    Select Case truth.dataStoreSyncAction
                                        Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_DELETE
                                        Case Sync.Core.ACTION_ITEM_ADD
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_ADD
                                            pushItemFieldsDSApp(truth)
                                        Case Sync.Core.ACTION_ITEM_UPDATE
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_UPDATE
                                            pushItemFieldsDSApp(truth)
                                        Case Sync.Core.ACTION_ITEM_PROCESSED
                                            truth.updateAction = Sync.Core.UPDATE_NONE
                                    End Select
                                ' An application action still at 0 means no pass classified it,
                                ' and such a pair is treated as an application add.
                                Case 0
                                    truth.updateAction = Sync.Core.UPDATE_APP_ITEM_ADD
                            End Select
                        ' Application to data store: data store deletes never delete application
                        ' items and become mark-deletes, and any application change updates the
                        ' data store.
                        Case Sync.Core.SYNC_DIRECTION_APP_TO_DATASTORE
                            Select Case truth.applicationSyncAction
                                Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                    truth.updateAction = Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                                Case Sync.Core.ACTION_ITEM_DELETE
                                    truth.updateAction = Sync.Core.UPDATE_DS_ITEM_DELETE
                                Case Sync.Core.ACTION_ITEM_ADD
                                    truth.updateAction = Sync.Core.UPDATE_DS_ITEM_ADD
                                Case Sync.Core.ACTION_ITEM_UPDATE
                                    Select Case truth.dataStoreSyncAction
                                        Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_ADD, Sync.Core.ACTION_ITEM_UPDATE, Sync.Core.ACTION_ITEM_PROCESSED
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_UPDATE
                                            'THIS USED TO BE Sync.Core.UPDATE_DS_ITEM_ADD But we can't push items into Google Calendar
                                            pushItemFieldsAppDS(truth)
                                    End Select
                                Case Sync.Core.ACTION_ITEM_PROCESSED
                                    Select Case truth.dataStoreSyncAction
                                        Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_ADD, Sync.Core.ACTION_ITEM_UPDATE, Sync.Core.ACTION_ITEM_PROCESSED
                                            truth.updateAction = Sync.Core.UPDATE_NONE
                                    End Select
                            End Select
                        ' Data store to application: data store changes add or update application
                        ' items, and application deletes only become mark-deletes.
                        Case Sync.Core.SYNC_DIRECTION_DATASTORE_TO_APP
                            Select Case truth.dataStoreSyncAction
                                Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                    truth.updateAction = Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                                Case Sync.Core.ACTION_ITEM_DELETE
                                    truth.updateAction = Sync.Core.UPDATE_APP_ITEM_DELETE
                                Case Sync.Core.ACTION_ITEM_ADD
                                    truth.updateAction = Sync.Core.UPDATE_APP_ITEM_ADD
                                Case Sync.Core.ACTION_ITEM_UPDATE
                                    Select Case truth.applicationSyncAction
                                        Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_ADD, Sync.Core.ACTION_ITEM_UPDATE, Sync.Core.ACTION_ITEM_PROCESSED
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_UPDATE
                                            pushItemFieldsDSApp(truth)
                                    End Select
                                Case Sync.Core.ACTION_ITEM_PROCESSED
                                    Select Case truth.dataStoreSyncAction
                                        Case Sync.Core.ACTION_ITEM_MARK_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_DELETE
                                            truth.updateAction = Sync.Core.UPDATE_APP_ITEM_MARK_DELETE
                                        Case Sync.Core.ACTION_ITEM_ADD, Sync.Core.ACTION_ITEM_UPDATE, Sync.Core.ACTION_ITEM_PROCESSED
                                            truth.updateAction = Sync.Core.UPDATE_NONE
                                    End Select
                            End Select
                    End Select
                End If
            End While

        Catch ex As Exception
            u.logToFile("Core.mingleItems exception -->" & ex.Message, 1, LOG_FILE)
            u.logToFile("dsItem -->" & dsItem.dataStoreItemID, 1, LOG_FILE)
            u.logToFile("appItem -->" & appItem.applicationItemKey, 1, LOG_FILE)
            u.logToFile("truthItem -->" & truth.applicationItemKey & "--" & truth.updateAction, 1, LOG_FILE)
        End Try

    End Sub

    ''' <summary>
    ''' Fills blank data store properties from the application item without overwriting non-blank
    ''' ones. Every application property except the keys, lastSync and attendees is compared in
    ''' string form. When the application value is non-empty and the data store value is empty, the
    ''' same-named data store property receives it. Example: application title "Mgr" and data store
    ''' title "" give "Mgr"; a data store "Lead" is kept. GoogleContacts mode skips the whole copy.
    ''' </summary>
    Private Sub preserveData(ByVal truth As TruthItem)
        'copy fields of the AP to the DS if DS fields are blank and AP fields are not

        Dim apItem As ISyncItem = truth.applicationItem
        Dim dsItem As ISyncItem = truth.dataStoreItem

        Dim dataStoreTempString As String
        Dim appTempString As String

        For Each propInfo As PropertyInfo In apItem.GetType.GetProperties()

            Select Case propInfo.Name
                Case "applicationItemKey", "dataStoreItemID", "lastSync", "attendees"
                Case Else

                    If application <> MODE_GOOGLECONTACTS Then
                        appTempString = System.Convert.ChangeType(propInfo.GetValue(apItem, Nothing), propInfo.PropertyType).ToString
                        dataStoreTempString = System.Convert.ChangeType(propInfo.GetValue(dsItem, Nothing), propInfo.PropertyType).ToString

                        ' Relies on the data store object exposing a property of the same name,
                        ' and only writable ones are touched.
                        If dsItem.GetType.GetProperty(propInfo.Name).CanWrite Then

                            If appTempString <> "" And dataStoreTempString = "" Then
                                'automatic data preservation, don't write blanks

                                If dsItem.GetType.GetProperty(propInfo.Name).PropertyType.Name.ToLower = "string" Then
                                    ' String targets get the converted text; other targets get the
                                    ' raw application value.
                                    dsItem.GetType.GetProperty(propInfo.Name).SetValue(dsItem, appTempString, Nothing)
                                Else
                                    dsItem.GetType.GetProperty(propInfo.Name).SetValue(dsItem, propInfo.GetValue(apItem, Nothing), Nothing)

                                End If

                            End If
                        End If
                    End If

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Copies every property except the keys, lastSync and attendees from the side with the later
    ''' lastSync onto the other, the application winning ties. Read-only target properties are
    ''' skipped.
    ''' </summary>
    Private Sub syncItemFields(ByRef truth As TruthItem)

        Dim apItem As ISyncItem = truth.applicationItem
        Dim dsItem As ISyncItem = truth.dataStoreItem

        Dim dataStoreTempString As String
        Dim appTempString As String

        For Each propInfo As PropertyInfo In apItem.GetType.GetProperties()

            Select Case propInfo.Name
                Case "applicationItemKey", "dataStoreItemID", "lastSync", "attendees"
                Case Else

                    appTempString = System.Convert.ChangeType(propInfo.GetValue(apItem, Nothing), propInfo.PropertyType).ToString
                    dataStoreTempString = System.Convert.ChangeType(propInfo.GetValue(dsItem, Nothing), propInfo.PropertyType).ToString
                    ' The direction is tested per property but always against the same two
                    ' timestamps, so all properties flow the same way.
                    If apItem.lastSync >= dsItem.lastSync Then

                        If dsItem.GetType.GetProperty(propInfo.Name).CanWrite Then
                            If dsItem.GetType.GetProperty(propInfo.Name).PropertyType.Name.ToLower = "string" Then
                                dsItem.GetType.GetProperty(propInfo.Name).SetValue(dsItem, appTempString, Nothing)
                            Else
                                dsItem.GetType.GetProperty(propInfo.Name).SetValue(dsItem, propInfo.GetValue(apItem, Nothing), Nothing)

                            End If
                        End If
                    Else
                        If apItem.GetType.GetProperty(propInfo.Name).CanWrite Then
                            If apItem.GetType.GetProperty(propInfo.Name).PropertyType.Name.ToLower = "string" Then
                                apItem.GetType.GetProperty(propInfo.Name).SetValue(apItem, dataStoreTempString, Nothing)
                            Else
                                apItem.GetType.GetProperty(propInfo.Name).SetValue(apItem, propInfo.GetValue(dsItem, Nothing), Nothing)

                            End If
                        End If
                    End If

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Overwrites every writable data store property with the application value, except the keys,
    ''' lastSync, data store ID, href and attendees. There is no blank check, so empty application
    ''' values replace data store values.
    ''' </summary>
    Private Sub pushItemFieldsAppDS(ByRef truth As TruthItem)

        Dim apItem As ISyncItem = truth.applicationItem
        Dim dsItem As ISyncItem = truth.dataStoreItem
        Dim fieldValue As String

        For Each propInfo As PropertyInfo In apItem.GetType.GetProperties()
            Select Case propInfo.Name
                Case "applicationItemKey", "lastSync", "dataStoreItemID", "href", "attendees"
                Case Else
                    If propInfo.CanWrite Then
                        fieldValue = System.Convert.ChangeType(propInfo.GetValue(apItem, Nothing), propInfo.PropertyType).ToString
                        If dsItem Is Nothing Then
                            dsItem = apItem
                        ElseIf dsItem.GetType.GetProperty(propInfo.Name).PropertyType.Name.ToLower = "string" Then
                            dsItem.GetType.GetProperty(propInfo.Name).SetValue(dsItem, fieldValue, Nothing)
                        Else
                            dsItem.GetType.GetProperty(propInfo.Name).SetValue(dsItem, propInfo.GetValue(apItem, Nothing), Nothing)
                        End If
                    End If
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Reverse of pushItemFieldsAppDS. It iterates the data store object's properties and
    ''' overwrites the same-named application properties, skipping the keys, lastSync and attendees;
    ''' href is not excluded in this direction.
    ''' </summary>
    Private Sub pushItemFieldsDSApp(ByRef truth As TruthItem)

        Dim apItem As ISyncItem = truth.applicationItem
        Dim dsItem As ISyncItem = truth.dataStoreItem
        Dim fieldValue As String

        For Each propInfo As PropertyInfo In dsItem.GetType.GetProperties()
            Select Case propInfo.Name
                Case "applicationItemKey", "dataStoreItemID", "lastSync", "attendees"
                Case Else

                    If propInfo.CanWrite Then
                        If apItem Is Nothing Then
                            apItem = dsItem
                            Exit Sub
                        End If
                        fieldValue = System.Convert.ChangeType(propInfo.GetValue(dsItem, Nothing), propInfo.PropertyType).ToString
                        If apItem.GetType.GetProperty(propInfo.Name).PropertyType.Name.ToLower = "string" Then
                            apItem.GetType.GetProperty(propInfo.Name).SetValue(apItem, fieldValue, Nothing)
                        Else
                            apItem.GetType.GetProperty(propInfo.Name).SetValue(apItem, propInfo.GetValue(dsItem, Nothing), Nothing)
                        End If
                    End If
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Sends application-side changes for both contacts and events. Each truth item's updateAction
    ''' routes its object into an add, update or delete list, and sendApplicationUpdates applies
    ''' them. The returned ID maps and error lists are then stored. Adds and updates are sent as
    ''' data store objects; deletes are sent as application objects.
    ''' </summary>
    Private Sub sendContactAppUpdates()

        Dim request As New Hashtable
        Dim syncAdd As New ArrayList
        Dim syncUpdate As New ArrayList
        Dim syncDelete As New ArrayList
        Dim truth As TruthItem

        Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()
        While di.MoveNext()
            truth = di.Value
            Select Case truth.updateAction
                Case Sync.Core.UPDATE_APP_ITEM_UPDATE
                    If syncCurrentFolder.folderType = Sync.Core.FOLDER_TYPE_CONTACTS Then
                        ' For contacts, the data store object takes the truth key only when the
                        ' truth has a positive key and the object has none. For events, it is
                        ' filled whenever the object has none.
                        If u.OverrideBlank(truth.applicationItemKey, 0, "") > 0 And u.OverrideBlank(truth.dataStoreItem.applicationItemKey, 0, "") = 0 Then
                            truth.dataStoreItem.applicationItemKey = truth.applicationItemKey
                        End If
                    Else
                        If u.OverrideBlank(truth.dataStoreItem.applicationItemKey, 0, "") = 0 Then
                            truth.dataStoreItem.applicationItemKey = truth.applicationItemKey
                        End If
                    End If
                    syncUpdate.Add(truth.dataStoreItem)
                ' A data store mark-delete sends the application object to the application delete
                ' list. The data store copy is only flagged later, in the commit.
                Case Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                    syncDelete.Add(truth.applicationItem)
                Case Sync.Core.UPDATE_APP_ITEM_ADD
                    ' Each add goes to the front of the list, so adds are sent in the reverse of
                    ' the enumeration order.
                    syncAdd.Insert(0, truth.dataStoreItem)
                Case Sync.Core.UPDATE_APP_ITEM_DELETE
                    syncDelete.Add(truth.applicationItem)
                ' Data store deletes need nothing from the application; sendClientDSUpdates
                ' handles them.
                Case Sync.Core.UPDATE_DS_ITEM_DELETE

            End Select
        End While


        With request
            .Add("folder", syncCurrentFolder)
            .Add("add", syncAdd)
            .Add("update", syncUpdate)
            .Add("delete", syncDelete)
        End With

        u.logToFile("   > sendApplicationUpdates (Adds) -> " & syncAdd.Count, 2, LOG_FILE)
        u.logToFile("   > sendApplicationUpdates (Update) -> " & syncUpdate.Count, 2, LOG_FILE)
        u.logToFile("   > sendApplicationUpdates (Delete) -> " & syncDelete.Count, 2, LOG_FILE)

        returnResult = sendApplicationUpdates(request)

        ' A fatal flag stops here and reports syncFatalErrors, and the caller then ends the sync.
        If returnResult.ContainsKey("fatalErrors") Then
            syncHasFatalErrors = True
            addError("The application folder could not be synced due to the following errors:")
            For i = 0 To syncFatalErrors.Count - 1
                addError(syncFatalErrors(i))
            Next
            Exit Sub
        Else

            ' Each table maps dataStoreItemID to the applicationItemKey after the operation.
            syncAppAdd = returnResult("add")
            syncAppUpdate = returnResult("update")
            syncAppDelete = returnResult("delete")

            If returnResult.ContainsKey("addErrors") Then appendErrors(returnResult("addErrors"))
            If returnResult.ContainsKey("updateErrors") Then appendErrors(returnResult("updateErrors"))
            If returnResult.ContainsKey("deleteErrors") Then appendErrors(returnResult("deleteErrors"))

        End If

    End Sub

    ''' <summary>
    ''' Builds the application's view of one folder as ISyncItem objects. Contacts come from
    ''' sptCMFolderItemsGet and events from the calendar layer, both queried with the folder's
    ''' lastSync. Returns "items" on success, or only "errors" if anything throws, including a
    ''' missing view right on an event folder.
    ''' </summary>
    Public Function getApplicationItems(ByVal folder As Folder) As Hashtable


        Dim contactRec As Contact
        Dim event1 As icsParserEventProperties
        Dim calEventList As DataView = New DataView()
        Dim dr As DataRowView
        Dim hr As Hashtable = New Hashtable
        Dim itemList As New ArrayList

        Try


            If folder.folderType = Sync.Core.FOLDER_TYPE_CONTACTS Then

                d.RemoveParameters()
                d.AddParameter("@userKey", userKey)
                d.AddParameter("@companyKey", companyKey)
                d.AddParameter("@cmFolderKey", folder.applicationCMFolderKey)
                ' The folder's lastSync is passed as the modified-date filter for contacts.
                d.AddParameter("@lastModifiedDate", u.DBValue(folder.lastSync))
                d.AddParameter("@application", application.ToLower)

                calEventList = d.ExecuteDataView("sptCMFolderItemsGet")

                If Not IsNothing(calEventList) Then

                    For Each dr In calEventList

                        contactRec = New Contact()
                        contactRec.anniversary = u.OverrideNull(dr("Anniversary"))
                        ' Contacts are user rows: the UserKey column is the application key, which
                        ' matches the tUser updates in the address helpers.
                        contactRec.applicationItemKey = u.OverrideNull(dr("UserKey"))
                        contactRec.assistantsName = u.OverrideNull(dr("Assistant"))
                        contactRec.assistantsPhone = u.OverrideNull(dr("AssistantPhone"))
                        contactRec.birthday = u.OverrideNull(dr("Birthday"))
                        contactRec.businessAddressCity = u.OverrideNull(dr("BusinessCity"))
                        contactRec.businessAddressCountry = u.OverrideNull(dr("BusinessCountry"))
                        contactRec.businessAddressPostalCode = u.OverrideNull(dr("BusinessPostalCode"))
                        contactRec.businessAddressState = u.OverrideNull(dr("BusinessState"))
                        contactRec.businessAddressStreet = u.OverrideNull(dr("BusinessStreet"))
                        contactRec.businessAddressStreet2 = u.OverrideNull(dr("BusinessStreet2"))
                        contactRec.businessAddressStreet3 = u.OverrideNull(dr("BusinessStreet3"))
                        contactRec.businessFax = u.OverrideNull(dr("Fax"))
                        contactRec.businessPhone = u.OverrideNull(dr("Phone1"))
                        contactRec.children = u.OverrideNull(dr("Children"))
                        contactRec.company = u.OverrideNull(dr("UserCompanyName"))
                        contactRec.email = u.OverrideNull(dr("Email"))
                        contactRec.firstName = u.OverrideNull(dr("FirstName"))
                        contactRec.hobbies = u.OverrideNull(dr("Hobbies"))
                        contactRec.homeAddressCity = u.OverrideNull(dr("HomeCity"))
                        contactRec.homeAddressCountry = u.OverrideNull(dr("HomeCountry"))
                        contactRec.homeAddressPostalCode = u.OverrideNull(dr("HomePostalCode"))
                        contactRec.homeAddressState = u.OverrideNull(dr("HomeState"))
                        contactRec.homeAddressStreet = u.OverrideNull(dr("HomeStreet"))
                        contactRec.homeAddressStreet2 = u.OverrideNull(dr("HomeStreet2"))
                        contactRec.homeAddressStreet3 = u.OverrideNull(dr("HomeStreet3"))
                        contactRec.homePhone = u.OverrideNull(dr("Phone2"))
                        contactRec.title = u.OverrideNull(dr("Title"))
                        contactRec.lastName = u.OverrideNull(dr("LastName"))
                        contactRec.middleName = u.OverrideNull(dr("MiddleName"))
                        contactRec.mobilePhone = u.OverrideNull(dr("Cell"))
                        contactRec.notes = u.OverrideNull(dr("Comments"))
                        contactRec.otherAddressCity = u.OverrideNull(dr("OtherCity"))
                        contactRec.otherAddressCountry = u.OverrideNull(dr("OtherCountry"))
                        contactRec.otherAddressPostalCode = u.OverrideNull(dr("OtherPostalCode"))
                        contactRec.otherAddressState = u.OverrideNull(dr("OtherState"))
                        contactRec.otherAddressStreet = u.OverrideNull(dr("OtherStreet"))
                        contactRec.otherAddressStreet2 = u.OverrideNull(dr("OtherStreet2"))
                        contactRec.otherAddressStreet3 = u.OverrideNull(dr("OtherStreet3"))
                        contactRec.salutation = u.OverrideNull(dr("Salutation"))
                        contactRec.spouse = u.OverrideNull(dr("SpouseName"))
                        ' LastModified becomes lastSync, which syncItems compares with the stored
                        ' sync time.
                        contactRec.lastSync = u.OverrideNull(dr("LastModified"))
                        contactRec.pager = u.OverrideNull(dr("Pager"))
                        contactRec.department = u.OverrideNull(dr("Department"))

                        itemList.Add(contactRec)

                    Next dr

                End If

            Else

                Dim calSync = New CalendarSync(userKey, companyKey, application, 35)
                Dim syncFolder As CalendarSyncFolder = calSync.getFolder(folder.applicationCMFolderKey)
                ' A loaded folder without view rights aborts with an exception; a folder that did
                ' not load is queried anyway.
                If syncFolder.folderLoaded Then
                    If Not syncFolder.canView Then
                        Throw New Exception("NO RIGHTS TO VIEW FOLDER")
                    End If
                End If

                ' The window starts startMonth months from today (for example, -2 starts two
                ' months back) and runs to a fixed far date. The folder's lastSync is passed as
                ' the last argument.
                calEventList = calSync.getEvents(folder.applicationCMFolderKey, Today.AddMonths(folder.startMonth), New Date(2079, 1, 1), False, Nothing, folder.lastSync)

                'save these events 
                If Not IsNothing(calEventList) Then
                    ' Rows are read in descending CalendarKey order, then descending ParentKey.
                    calEventList.Sort = "CalendarKey DESC, ParentKey DESC"
                    For Each dr In calEventList
                        event1 = New icsParserEventProperties()
                        event1.applicationItemKey = u.OverrideNull(dr("CalendarKey"))
                        event1.subject = u.OverrideNull(dr("Subject"))
                        event1.description = u.OverrideNull(dr("Description"))
                        event1.location = u.OverrideNull(dr("Location"))

                        If u.OverrideNull(dr("AllDayEvent"), 0) = 1 Then
                            event1.eventStart = dr("EventStart")
                            event1.eventEnd = dr("EventEnd")
                            event1.recurringEndDate = dr("RecurringEndDate")
                        Else
                            event1.eventStart = dr("EventStart")
                            event1.eventEnd = dr("EventEnd")
                            event1.recurringEndDate = dr("RecurringEndDate")
                        End If

                        event1.isPrivate = u.OverrideNull(dr("Private"), 0)
                        event1.showTimeAs = u.OverrideNull(dr("ShowTimeAs"))
                        event1.allDay = u.OverrideNull(dr("AllDayEvent"))
                        event1.recurringCount = u.OverrideNull(dr("RecurringCount"), 0)
                        event1.freq = u.OverrideNull(dr("Freq"))
                        event1.interval = u.OverrideNull(dr("Interval"), 0)
                        event1.bySetPos = u.OverrideNull(dr("BySetPos"), 0)
                        event1.byMonthDay = u.OverrideNull(dr("ByMonthDay"), 0)
                        event1.byMonth = u.OverrideNull(dr("ByMonth"), 0)
                        event1.su = u.OverrideNull(dr("SU"), 0)
                        event1.mo = u.OverrideNull(dr("MO"), 0)
                        event1.tu = u.OverrideNull(dr("TU"), 0)
                        event1.we = u.OverrideNull(dr("WE"), 0)
                        event1.th = u.OverrideNull(dr("TH"), 0)
                        event1.fr = u.OverrideNull(dr("FR"), 0)
                        event1.sa = u.OverrideNull(dr("SA"), 0)
                        event1.recurring = u.OverrideNull(dr("Recurring"))
                        event1.recurringEndType = u.OverrideNull(dr("RecurringEndType"))
                        event1.reminderTime = u.OverrideNull(dr("ReminderTime"), 0)
                        event1.lastSync = u.OverrideNull(dr("LastModified"))
                        event1.originalStart = u.OverrideNull(dr("OriginalStart"))
                        event1.originalEnd = u.OverrideNull(dr("OriginalEnd"))
                        event1.parentApplicationItemKey = u.OverrideNull(dr("ParentKey"), 0)
                        event1.deleted = u.OverrideNull(dr("Deleted"), 0)
                        event1.showTimeAs = u.OverrideNull(dr("ShowTimeAs"), 0)
                        event1.sequence = u.OverrideNull(dr("Sequence"), 0)
                        ' Exchange 2010 and later prefer the UID stored on the sync row, falling
                        ' back to the calendar's Exchange2010UID column. Other modes use the
                        ' calendar UID.
                        If application = MODE_EXCHANGE2010 Or application = MODE_EXCHANGE2013 Or application = MODE_EXCHANGE2016 Then
                            event1.UID = u.OverrideNull(dr("tSyncItemUID"), u.OverrideNull(dr("Exchange2010UID")))
                        Else
                            event1.UID = u.OverrideNull(dr("UID"))
                        End If

                        ' Child rows (ParentKey above zero) get instance type 3, which the relink
                        ' step in syncItems looks for; masters get -1.
                        If u.OverrideNull(dr("ParentKey"), 0) > 0 Then
                            event1.exchangeInstanceType = 3
                        Else
                            event1.exchangeInstanceType = -1
                            ' Recurring masters in the Exchange modes collect their children's
                            ' original starts into exDate, comma-separated and appended to any
                            ' existing value. For the 2010 and later modes, only deleted children
                            ' count. Example: two qualifying children give "s1,s2".
                            If (application = MODE_EXCHANGE Or application = MODE_EXCHANGE2010 Or application = MODE_EXCHANGE2013 Or application = MODE_EXCHANGE2016) And u.OverrideNull(dr("ParentKey"), 0) = 0 And u.OverrideNull(dr("Recurring")) = 1 Then
                                Dim drEx As DataView
                                d.RemoveParameters()
                                If application = MODE_EXCHANGE2010 Or application = MODE_EXCHANGE2013 Or application = MODE_EXCHANGE2016 Then
                                    drEx = d.ExecuteDataView(CommandType.Text, "SELECT OriginalStart FROM tCalendar (NOLOCK) WHERE Deleted = 1 AND ParentKey = " & dr("CalendarKey"))
                                Else
                                    drEx = d.ExecuteDataView(CommandType.Text, "SELECT OriginalStart FROM tCalendar (NOLOCK) WHERE ParentKey = " & dr("CalendarKey"))
                                End If

                                If d.Populated Then
                                    Dim ex As String = ""
                                    For Each ddcRow As DataRowView In drEx
                                        If ex.Length > 0 Then ex &= ","
                                        ex &= ddcRow("OriginalStart")
                                    Next
                                    event1.exDate &= ex
                                End If

                            End If

                        End If

                        ' Google mode needs the extra UID, organizer and attendee fields.
                        If application = MODE_GOOGLE Then
                            event1.GoogleUID = u.OverrideNull(dr("GoogleUID"))
                            event1.organizerTimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"))
                            event1.isAttendee = u.OverrideNull(dr("IsAttendee"), 0)
                            event1.organizerKey = u.OverrideNull(dr("OrganizerKey"))
                        End If

                        itemList.Add(event1)
                    Next
                End If
            End If

            hr.Add("items", itemList)

        Catch ex As Exception
            ' On failure only "errors" is set, and callers test for it before reading "items".
            hr("errors") = New ArrayList From {ex.Message}
        End Try

        Return hr

    End Function

    ''' <summary>
    ''' Lists every live application key with its LastModified, ignoring modification dates, so
    ''' syncItems can tell deleted application items from unchanged ones. Contacts are keyed by
    ''' UserKey as Long and events by CalendarKey. Errors are stored under "errors" in the same
    ''' table.
    ''' </summary>
    Public Function getAppItemsCheckForDeletes(ByVal folder As Folder) As Hashtable

        Dim calEventList As DataView = New DataView()
        Dim dr As DataRowView
        Dim returnList As New Hashtable
        Dim minDate As String = "01/01/1901"

        Try

            If folder.folderType = Sync.Core.FOLDER_TYPE_CONTACTS Then

                d.RemoveParameters()
                d.AddParameter("@userKey", userKey)
                d.AddParameter("@companyKey", companyKey)
                d.AddParameter("@cmFolderKey", folder.applicationCMFolderKey)
                d.AddParameter("@lastModifiedDate", minDate)
                d.AddParameter("@application", application.ToLower)

                calEventList = d.ExecuteDataView("sptCMFolderItemsGet")

                If Not IsNothing(calEventList) Then

                    For Each dr In calEventList
                        ' A repeated UserKey makes Add throw, and the Catch turns that into an
                        ' "errors" entry.
                        returnList.Add(CLng(u.OverrideNull(dr("UserKey"))), u.OverrideNull(dr("LastModified")))
                    Next dr

                End If

            Else

                Dim calSync = New CalendarSync(userKey, companyKey, application, 35)
                Dim syncFolder As CalendarSyncFolder = calSync.getFolder(folder.applicationCMFolderKey)
                If syncFolder.folderLoaded Then
                    If Not syncFolder.canView Then
                        Throw New Exception("NO RIGHTS TO VIEW FOLDER")
                    End If
                End If

                ' Unlike getApplicationItems, this call starts at the early fixed date and does
                ' not pass the folder's lastSync.
                calEventList = calSync.getEvents(folder.applicationCMFolderKey, minDate, New Date(2079, 1, 1), True, Nothing, New Date(1901, 1, 1))

                If Not IsNothing(calEventList) Then
                    calEventList.RowFilter = "Deleted <> 1 AND AttendeeStatus <> 3" 'AttendeeStatus <> 3 is used for google calendar to denote a declined invite
                    For Each dr In calEventList
                        ' Only the first row per CalendarKey is kept, and a null key becomes 0.
                        If Not returnList.ContainsKey(u.OverrideNull(dr("CalendarKey"), 0)) Then
                            returnList.Add(u.OverrideNull(dr("CalendarKey"), 0), u.OverrideNull(dr("LastModified")))
                        End If
                    Next
                End If

            End If




        Catch ex As Exception
            returnList("errors") = New ArrayList From {ex.Message}
        End Try

        Return returnList

    End Function


    ''' <summary>
    ''' Builds the data store lists and syncCommit from the final updateActions. Each truth item's
    ''' object is stamped with its action and lastSync. Data store adds and updates carry the
    ''' application object, data store deletes carry the data store object, and every
    ''' application-side outcome goes to syncCommit. The new lists are then merged with whatever the
    ''' three tables already hold, leaving one list per key.
    ''' </summary>
    Private Sub sendClientDSUpdates()

        Dim request As New Hashtable
        Dim syncAdd As New ArrayList
        Dim syncUpdate As New ArrayList
        Dim syncDelete As New ArrayList
        Dim syncMarkDelete As New ArrayList

        ' These tables can be Nothing when syncFolderClientCommit replaced them from a client
        ' result that lacked those keys.
        If syncDSAdd Is Nothing Then
            syncDSAdd = New Hashtable
        End If

        If syncDSUpdate Is Nothing Then
            syncDSUpdate = New Hashtable
        End If

        If syncDSDelete Is Nothing Then
            syncDSDelete = New Hashtable
        End If

        If syncCommit Is Nothing Then
            syncCommit = New Hashtable
        End If

        Dim truth As TruthItem

        Dim di As IDictionaryEnumerator = syncTruthItems.GetEnumerator()

        While di.MoveNext()

            truth = di.Value

            ' The application object, when present, is the one sent to the data store, so it
            ' carries the action, the stored lastSync and the data store ID.
            If Not IsNothing(truth.applicationItem) Then
                truth.applicationItem.itemAction = truth.updateAction
                truth.applicationItem.lastSync = truth.lastSync
                truth.applicationItem.dataStoreItemID = truth.dataStoreItemID
                ' sendContactAppUpdates ran earlier, and dorlemexAddContact writes the new key
                ' onto the object it inserts, so a pair created from the data store picks up its
                ' fresh application key here.
                If truth.applicationItemKey = 0 And Not IsNothing(truth.dataStoreItem) Then truth.applicationItemKey = truth.dataStoreItem.applicationItemKey 'wmjcal item key is latest item key
            ElseIf Not IsNothing(truth.dataStoreItem) Then
                ' Read through Object so that UID is resolved at run time. The UID is what
                ' syncFolderAppCommit later stores.
                Dim dataStoreItem As Object = truth.dataStoreItem
                truth.dataStoreItem.itemAction = truth.updateAction
                truth.dataStoreItem.lastSync = truth.lastSync
                truth.applicationItemKey = truth.dataStoreItem.applicationItemKey 'wmjcal item key is latest item key
                truth.uid = dataStoreItem.UID
            End If

            Select Case truth.updateAction
                Case Sync.Core.UPDATE_DS_ITEM_ADD
                    syncAdd.Add(truth.applicationItem)
                Case Sync.Core.UPDATE_DS_ITEM_UPDATE
                    syncUpdate.Add(truth.applicationItem)
                Case Sync.Core.UPDATE_DS_ITEM_DELETE
                    If Not truth.dataStoreItem Is Nothing Then
                        ' An existing itemAction on the data store object is kept; only a blank
                        ' one is filled.
                        If truth.dataStoreItem.itemAction = "" Then
                            truth.dataStoreItem.itemAction = truth.updateAction
                        End If
                    End If
                    syncMarkDelete.Add(truth.dataStoreItem)
                Case Sync.Core.UPDATE_APP_ITEM_UPDATE, Sync.Core.UPDATE_APP_ITEM_ADD, Sync.Core.UPDATE_APP_ITEM_DELETE, Sync.Core.UPDATE_APP_ITEM_MARK_DELETE, Sync.Core.UPDATE_DS_ITEM_MARK_DELETE
                    ' Keys run 0, 1, 2… because each one is the current count.
                    syncCommit.Add(syncCommit.Count, truth)
            End Select
        End While

        ' Merge: the older entries are appended after the new ones, and the table is rebuilt with
        ' a single "add" key.
        If syncDSAdd.ContainsKey("add") Then
            'array exist so make a array and add items to it 
            Dim syncAddWorking As ArrayList = CType(syncDSAdd("add"), ArrayList)
            For Each xItem In syncAddWorking
                syncAdd.Add(xItem)
                If application = MODE_EXCHANGE2010 Or application = MODE_EXCHANGE2013 Or application = MODE_EXCHANGE2016 Then
                    If syncCurrentFolder.folderType = Sync.Core.FOLDER_TYPE_EVENTS Then
                        ' Records the parent of each event sent to the data store, so
                        ' syncExceptionCleanup keeps that parent's exceptions.
                        If Not exceptionEventParentChild.ContainsKey(xItem.parentApplicationItemKey) Then ' exceptionEventParentChild gets filled in when the xItem's parents get added to DORLEMEX
                            exceptionEventParentChild.Add(xItem.parentApplicationItemKey, xItem.parentApplicationItemKey)
                        End If
                    End If
                End If
            Next
            syncDSAdd.Clear()
            syncDSAdd.Add("add", syncAdd)
        Else
            ' With no earlier list, the new one is stored directly, and the same parent
            ' bookkeeping is done for the new items.
            syncDSAdd.Add("add", syncAdd)
            If application = MODE_EXCHANGE2010 Or application = MODE_EXCHANGE2013 Or application = MODE_EXCHANGE2016 Then
                If syncCurrentFolder.folderType = Sync.Core.FOLDER_TYPE_EVENTS Then
                    For Each xItem In syncAdd
                        If Not exceptionEventParentChild.ContainsKey(xItem.parentApplicationItemKey) Then ' exceptionEventParentChild gets filled in when the xItem's parents get added to DORLEMEX
                            exceptionEventParentChild.Add(xItem.parentApplicationItemKey, xItem.parentApplicationItemKey)
                        End If
                    Next
                End If
            End If
        End If

        ' The same merge is applied to updates and then to deletes.
        If syncDSUpdate.ContainsKey("update") Then
            Dim syncUpdateWorking As ArrayList = syncDSUpdate("update")
            For Each xItem In syncUpdateWorking
                syncUpdate.Add(xItem)
            Next
            syncDSUpdate.Clear()
            syncDSUpdate.Add("update", syncUpdate)
        Else
            syncDSUpdate.Add("update", syncUpdate)
        End If

        If syncDSDelete.ContainsKey("delete") Then
            Dim syncDeleteWorking As ArrayList = syncDSDelete("delete")
            For Each xItem In syncDeleteWorking
                syncMarkDelete.Add(xItem)
            Next
            syncDSDelete.Clear()
            syncDSDelete.Add("delete", syncMarkDelete)
        Else
            syncDSDelete.Add("delete", syncMarkDelete)
        End If

    End Sub


    ''' <summary>
    ''' Applies the request's add, update and delete lists to the application, item by item and by
    ''' folder type. For each list it returns a table from dataStoreItemID to the resulting
    ''' applicationItemKey. Example: an added contact with ID "x1" that is inserted as key 42 yields
    ''' add("x1") = 42. An invalid folder type or a duplicate ID throws, the message goes to errors,
    ''' and the lists completed before the failure are still returned.
    ''' </summary>
    Public Function sendApplicationUpdates(ByVal request As Hashtable) As Hashtable

        Dim add As New Hashtable
        Dim update As New Hashtable
        Dim delete As New Hashtable
        Dim retMethod As New Hashtable

        Try

            Dim reqFolder As Folder = request("folder")

            If request.ContainsKey("add") Then

                Select Case reqFolder.folderType

                    Case Sync.Core.FOLDER_TYPE_CONTACTS
                        For Each i In request("add")
                            dorlemexAddContact(i, reqFolder)
                            ' The key is read after the call because dorlemexAddContact writes the
                            ' new key onto this same object.
                            add.Add(i.dataStoreItemID, i.applicationItemKey)
                        Next

                    Case Sync.Core.FOLDER_TYPE_EVENTS
                        For Each i In request("add")
                            u.logToFile("   >>>   calendar add (start) -> " & i.subject, 3, LOG_FILE)
                            dorlemexAddEvent(i, reqFolder, application)
                            add.Add(i.dataStoreItemID, i.applicationItemKey)
                            u.logToFile("   >>>   calendar add (end)   -> " & i.applicationItemKey, 3, LOG_FILE)
                        Next

                    Case Else
                        Throw New Exception("COMMUNICATIONS: add - Folder type is invalid")
                End Select

                retMethod.Add("add", add)

            End If

            If request.ContainsKey("update") Then

                Select Case reqFolder.folderType

                    Case Sync.Core.FOLDER_TYPE_CONTACTS
                        For Each i In request("update")
                            dorlemexUpdateContact(i, reqFolder)
                            update.Add(i.dataStoreItemID, i.applicationItemKey)
                        Next

                    Case Sync.Core.FOLDER_TYPE_EVENTS
                        For Each i In request("update")
                            u.logToFile("   >>>   calendar update (start) -> " & i.subject, 3, LOG_FILE)
                            dorlemexUpdateEvent(i, application)
                            update.Add(i.dataStoreItemID, i.applicationItemKey)
                            u.logToFile("   >>>   calendar update (end)   -> " & i.applicationItemKey, 3, LOG_FILE)
                        Next

                    Case Else
                        Throw New Exception("COMMUNICATIONS: update - Folder type is invalid")
                End Select

                retMethod.Add("update", update)

            End If

            If request.ContainsKey("delete") Then

                Select Case reqFolder.folderType

                    Case Sync.Core.FOLDER_TYPE_CONTACTS
                        For Each i In request("delete")
                            dorlemexDeleteContact(i)
                            delete.Add(i.dataStoreItemID, i.applicationItemKey)
                        Next

                    Case Sync.Core.FOLDER_TYPE_EVENTS
                        For Each i In request("delete")
                            u.logToFile("   >>>   calendar delete (start) -> " & i.subject, 3, LOG_FILE)
                            ' With the event delete preference off, dorlemexDeleteEvent removes
                            ' nothing, but the item is still recorded.
                            dorlemexDeleteEvent(i)
                            delete.Add(i.dataStoreItemID, i.applicationItemKey)
                            u.logToFile("   >>>   calendar delete (end)   -> " & i.applicationItemKey, 3, LOG_FILE)
                        Next

                    Case Else
                        Throw New Exception("COMMUNICATIONS: delete - Folder type is invalid")
                End Select

                retMethod.Add("delete", delete)

            End If

        Catch ex As Exception
            addError(ex.Message)
        End Try

        Return retMethod

    End Function

    ''' <summary>
    ''' Inserts one contact through sptUserContactSyncUpdate. A non-negative return value is the new
    ''' user key, which is written back onto the contact. Each address with a non-empty street is
    ''' then added (1 business, 2 home, 3 other, numbered as in MODE_ADDRESS_*). Negative return
    ''' values leave the contact unchanged. Exceptions are emailed rather than added to errors, so
    ''' callers still record the item.
    ''' </summary>
    Public Sub dorlemexAddContact(ByRef contactItem As Contact, ByVal folder As Object)

        Try
            d.RemoveParameters()
            d.AddParameter("@ModifiedByKey", SqlDbType.Int, 16, userKey)
            d.AddParameter("@Application", SqlDbType.VarChar, 50, application)
            d.AddParameter("@UserKey", SqlDbType.Int, 16, contactItem.applicationItemKey)
            d.AddParameter("@CompanyKey", SqlDbType.Int, 16, 0)
            d.AddParameter("@FirstName", SqlDbType.VarChar, 100, u.DBValue(contactItem.firstName))
            d.AddParameter("@MiddleName", SqlDbType.VarChar, 100, u.DBValue(contactItem.middleName))
            d.AddParameter("@LastName", SqlDbType.VarChar, 100, u.DBValue(contactItem.lastName))
            d.AddParameter("@Salutation", SqlDbType.VarChar, Sync.Core.UPDATE_DS_ITEM_MARK_DELETE, u.DBValue(contactItem.salutation))
            d.AddParameter("@Phone1", SqlDbType.VarChar, 50, u.DBValue(contactItem.businessPhone))
            d.AddParameter("@Phone2", SqlDbType.VarChar, 50, u.DBValue(contactItem.homePhone))
            d.AddParameter("@Cell", SqlDbType.VarChar, 50, u.DBValue(contactItem.mobilePhone))
            d.AddParameter("@Fax", SqlDbType.VarChar, 50, u.DBValue(contactItem.businessFax))
            d.AddParameter("@Pager", SqlDbType.VarChar, 50, u.DBValue(contactItem.pager))
            d.AddParameter("@Title", SqlDbType.VarChar, 200, u.DBValue(contactItem.title))
            d.AddParameter("@Email", SqlDbType.VarChar, 100, u.DBValue(contactItem.email))
            d.AddParameter("@OwnerCompanyKey", SqlDbType.Int, 16, companyKey)
            d.AddParameter("@Department", SqlDbType.VarChar, 300, u.DBValue(contactItem.department))
            d.AddParameter("@Assistant", SqlDbType.VarChar, 300, u.DBValue(contactItem.assistantsName))
            d.AddParameter("@AssistantPhone", SqlDbType.VarChar, 50, u.DBValue(contactItem.assistantsPhone))
            ' A birthday whose database form equals this literal is sent with the time shown below
            ' instead of midnight.
            If u.OverrideBlank(u.DBValue(contactItem.birthday)) = "1970-01-01" Then
                d.AddParameter("@Birthday", SqlDbType.DateTime, "1970-01-01 00:01:00.000")
            Else
                d.AddParameter("@Birthday", SqlDbType.DateTime, u.DBValue(contactItem.birthday))
            End If

            d.AddParameter("@SpouseName", SqlDbType.VarChar, 300, u.DBValue(contactItem.spouse))
            d.AddParameter("@Children", SqlDbType.VarChar, 500, u.DBValue(contactItem.children))
            d.AddParameter("@Anniversary", SqlDbType.DateTime, u.DBValue(contactItem.anniversary))
            d.AddParameter("@Hobbies", SqlDbType.VarChar, 500, u.DBValue(contactItem.hobbies))
            d.AddParameter("@UserCompanyName", SqlDbType.VarChar, 200, u.DBValue(contactItem.company))
            d.AddParameter("@TimeZoneIndex", SqlDbType.Int, 16, u.DBValue(timeZoneIndex))
            d.AddParameter("@OwnerUserKey", SqlDbType.Int, 16, u.DBValue(userKey))
            d.AddParameter("@CMFolderKey", SqlDbType.Int, 16, folder.applicationCMFolderKey)
            d.AddParameter("@Comments", SqlDbType.Text, u.DBValue(contactItem.notes))
            d.AddParameter("@OriginalVCard", SqlDbType.Text, u.DBValue(contactItem.originalVCard))

            d.ExecNonQuery("sptUserContactSyncUpdate")

            ' Only a clean call is examined; with DAL errors nothing is written back.
            If d.ErrorCount = 0 Then
                If d.ReturnValue < 0 Then
                    Select Case d.ReturnValue
                        Case -1
                        Case -2

                    End Select
                Else
                    contactItem.applicationItemKey = d.ReturnValue
                    If Len(contactItem.businessAddressStreet) > 0 Then
                        addAddress(contactItem.applicationItemKey, contactItem.businessAddressStreet, contactItem.businessAddressStreet2, contactItem.businessAddressStreet3, contactItem.businessAddressCity, contactItem.businessAddressState, contactItem.businessAddressPostalCode, contactItem.businessAddressCountry, 1, 1, "Default Business")
                    End If
                    If Len(contactItem.homeAddressStreet) > 0 Then
                        addAddress(contactItem.applicationItemKey, contactItem.homeAddressStreet, contactItem.homeAddressStreet2, contactItem.homeAddressStreet3, contactItem.homeAddressCity, contactItem.homeAddressState, contactItem.homeAddressPostalCode, contactItem.homeAddressCountry, 1, 2, "Default Home")
                    End If
                    If Len(contactItem.otherAddressStreet) > 0 Then
                        addAddress(contactItem.applicationItemKey, contactItem.otherAddressStreet, contactItem.otherAddressStreet2, contactItem.otherAddressStreet3, contactItem.otherAddressCity, contactItem.otherAddressState, contactItem.otherAddressPostalCode, contactItem.otherAddressCountry, 1, 3, "Default Other")
                    End If

                End If
            End If

        Catch ex As Exception
            u.EmailError("Error on Sync", ex.Message & ex.StackTrace)

        End Try


    End Sub

    ''' <summary>
    ''' Creates an address for a user and points the matching tUser column at it: mode 1 sets
    ''' AddressKey, 2 sets HomeAddressKey and 3 sets OtherAddressKey.
    ''' </summary>
    Private Sub addAddress(ByVal entityKey As Int64, _
                               ByVal street As String, _
                               ByVal street2 As String, _
                               ByVal street3 As String, _
                               ByVal city As String, _
                               ByVal state As String, _
                               ByVal postalCode As String, _
                               ByVal country As String, _
                               ByVal active As Integer, _
                               ByVal mode As Integer, _
                               Optional ByVal addressName As String = "Default")

        add.entityKey = entityKey
        Dim dr As DataRow
        d.RemoveParameters()
        ' The LEFT JOIN against a one-row derived table with AddressKey -1 returns one row shaped
        ' like tAddress, with null columns unless an address with that key exists. It serves as a
        ' blank row to fill and pass to the address service.
        dr = d.ExecuteDataRow(CommandType.Text, "SELECT a.* FROM (SELECT AddressKey = -1) b LEFT JOIN tAddress a (NOLOCK) ON a.AddressKey = b.AddressKey")

        dr("Address1") = street
        dr("Address2") = street2
        dr("Address3") = street3
        ' Key 0 on the blank row; the address service returns the real key.
        dr("AddressKey") = 0
        dr("AddressName") = addressName
        dr("City") = city
        dr("Country") = country
        dr("PostalCode") = postalCode
        dr("State") = state

        Dim addResult As Int64 = add.insertAddress(dr)
        'After it's added, set the contact's object to the new key.  Not required but good business practice.
        Dim s As String = "UPDATE tUser SET "
        ' The mode picks the tUser column that receives the key returned by insertAddress.
        Select Case mode
            Case 1
                s = s & "AddressKey"
            Case 2
                s = s & "HomeAddressKey"
            Case 3
                s = s & "OtherAddressKey"
        End Select
        s = s & " = " & addResult.ToString
        s = s & " WHERE UserKey = " & entityKey.ToString
        d.ExecNonQuery(CommandType.Text, s)
    End Sub

    ''' <summary>
    ''' Upsert for one of the user's three addresses. The current key is read from the tUser column
    ''' chosen by mode. A positive key updates that address in place; otherwise a new address is
    ''' added and linked.
    ''' </summary>
    Private Sub updateAddress(ByVal entityKey As Int64, _
                            ByVal street As String, _
                            ByVal street2 As String, _
                            ByVal street3 As String, _
                            ByVal city As String, _
                            ByVal state As String, _
                            ByVal postalCode As String, _
                            ByVal country As String, _
                            ByVal active As Integer, _
                            ByVal mode As Integer, _
                            Optional ByVal addressName As String = "Default")

        add.entityKey = entityKey
        Dim dr As DataRow
        Dim addressKey As Int64

        Select Case mode
            Case 1
                d.RemoveParameters()
                dr = d.ExecuteDataRow(CommandType.Text, "SELECT AddressKey FROM tUser WHERE UserKey = " & entityKey.ToString)
                addressKey = u.OverrideNull(dr("AddressKey"), 0)
            Case 2
                d.RemoveParameters()
                dr = d.ExecuteDataRow(CommandType.Text, "SELECT HomeAddressKey FROM tUser WHERE UserKey = " & entityKey.ToString)
                addressKey = u.OverrideNull(dr("HomeAddressKey"), 0)
            Case 3
                d.RemoveParameters()
                dr = d.ExecuteDataRow(CommandType.Text, "SELECT OtherAddressKey FROM tUser WHERE UserKey = " & entityKey.ToString)
                addressKey = u.OverrideNull(dr("OtherAddressKey"), 0)
        End Select


        If addressKey > 0 Then
            d.RemoveParameters()
            dr = d.ExecuteDataRow(CommandType.Text, "SELECT a.* FROM (SELECT AddressKey = -1) b LEFT JOIN tAddress a (NOLOCK) ON a.AddressKey = b.AddressKey")
            dr("Address1") = street
            dr("Address2") = street2
            dr("Address3") = street3
            dr("AddressKey") = addressKey
            dr("AddressName") = addressName
            dr("City") = city
            dr("Country") = country
            dr("PostalCode") = postalCode
            dr("State") = state
            add.updateAddress(dr)
        Else
            addAddress(entityKey, street, street2, street3, city, state, postalCode, country, active, mode, addressName)
        End If
    End Sub

    ''' <summary>
    ''' Removes the address linked through the tUser column chosen by mode. A null or 0 key means
    ''' nothing is linked, and nothing happens.
    ''' </summary>
    Private Sub deleteAddress(ByVal entityKey As Int64, _
                            ByVal mode As Integer)

        add.entityKey = entityKey

        Dim addressKey As Int64
        Dim dr As DataRow

        Select Case mode
            Case 1
                d.RemoveParameters()
                dr = d.ExecuteDataRow(CommandType.Text, "SELECT AddressKey FROM tUser WHERE UserKey = " & entityKey.ToString)
                addressKey = u.OverrideNull(dr("AddressKey"), 0)
            Case 2
                d.RemoveParameters()
                dr = d.ExecuteDataRow(CommandType.Text, "SELECT HomeAddressKey FROM tUser WHERE UserKey = " & entityKey.ToString)
                addressKey = u.OverrideNull(dr("HomeAddressKey"), 0)
            Case 3
                d.RemoveParameters()
                dr = d.ExecuteDataRow(CommandType.Text, "SELECT OtherAddressKey FROM tUser WHERE UserKey = " & entityKey.ToString)
                addressKey = u.OverrideNull(dr("OtherAddressKey"), 0)
        End Select


        If addressKey > 0 Then
            add.deleteAddress(addressKey)
        End If
    End Sub

    ''' <summary>
    ''' Updates one contact through sptUserContactSyncUpdate, then reconciles its three addresses.
    ''' Any non-empty street, state or city keeps the address, updating or creating it; all three
    ''' blank deletes it. Example: a home address with only a city still updates, while an other
    ''' address with a blank street, state and city is removed. Exceptions are emailed, not added to
    ''' errors.
    ''' </summary>
    Public Sub dorlemexUpdateContact(ByVal contactItem As Contact, ByVal folder As Object)

        Try
            d.RemoveParameters()
            d.AddParameter("@ModifiedByKey", SqlDbType.Int, 16, userKey)
            d.AddParameter("@Application", SqlDbType.VarChar, 50, application)
            d.AddParameter("@UserKey", SqlDbType.Int, 16, u.DBValue(contactItem.applicationItemKey))
            d.AddParameter("@CompanyKey", SqlDbType.Int, 16, 0)
            d.AddParameter("@FirstName", SqlDbType.VarChar, 100, u.DBValue(contactItem.firstName))
            d.AddParameter("@MiddleName", SqlDbType.VarChar, 100, u.DBValue(contactItem.middleName))
            d.AddParameter("@LastName", SqlDbType.VarChar, 100, u.DBValue(contactItem.lastName))
            d.AddParameter("@Salutation", SqlDbType.VarChar, Sync.Core.UPDATE_DS_ITEM_MARK_DELETE, u.DBValue(contactItem.salutation))
            d.AddParameter("@Phone1", SqlDbType.VarChar, 50, u.DBValue(contactItem.businessPhone))
            d.AddParameter("@Phone2", SqlDbType.VarChar, 50, u.DBValue(contactItem.homePhone))
            d.AddParameter("@Cell", SqlDbType.VarChar, 50, u.DBValue(contactItem.mobilePhone))
            d.AddParameter("@Fax", SqlDbType.VarChar, 50, u.DBValue(contactItem.businessFax))
            d.AddParameter("@Pager", SqlDbType.VarChar, 50, u.DBValue(contactItem.pager))
            d.AddParameter("@Title", SqlDbType.VarChar, 200, u.DBValue(contactItem.title))
            d.AddParameter("@Email", SqlDbType.VarChar, 100, u.DBValue(contactItem.email))
            d.AddParameter("@OwnerCompanyKey", SqlDbType.Int, 16, companyKey)
            d.AddParameter("@Department", SqlDbType.VarChar, 300, u.DBValue(contactItem.department))
            d.AddParameter("@Assistant", SqlDbType.VarChar, 300, u.DBValue(contactItem.assistantsName))
            d.AddParameter("@AssistantPhone", SqlDbType.VarChar, 50, u.DBValue(contactItem.assistantsPhone))
            If u.OverrideBlank(u.DBValue(contactItem.birthday)) = "1970-01-01" Then
                d.AddParameter("@Birthday", SqlDbType.DateTime, "1970-01-01 00:01:00.000")
            Else
                d.AddParameter("@Birthday", SqlDbType.DateTime, u.DBValue(contactItem.birthday))
            End If

            d.AddParameter("@SpouseName", SqlDbType.VarChar, 300, u.DBValue(contactItem.spouse))
            d.AddParameter("@Children", SqlDbType.VarChar, 500, u.DBValue(contactItem.children))
            d.AddParameter("@Anniversary", SqlDbType.DateTime, u.DBValue(contactItem.anniversary))
            d.AddParameter("@Hobbies", SqlDbType.VarChar, 500, u.DBValue(contactItem.hobbies))
            d.AddParameter("@UserCompanyName", SqlDbType.VarChar, 200, u.DBValue(contactItem.company))
            d.AddParameter("@TimeZoneIndex", SqlDbType.Int, 16, u.DBValue(timeZoneIndex))
            d.AddParameter("@OwnerUserKey", SqlDbType.Int, 16, u.DBValue(userKey))
            d.AddParameter("@CMFolderKey", SqlDbType.Int, 16, u.DBValue(folder.applicationCMFolderKey))
            d.AddParameter("@Comments", SqlDbType.Text, u.DBValue(contactItem.notes))
            d.AddParameter("@OriginalVCard", SqlDbType.Text, u.DBValue(contactItem.originalVCard))

            d.ExecNonQuery("sptUserContactSyncUpdate")

            If d.ErrorCount = 0 Then
                If d.ReturnValue < 0 Then
                    Select Case d.ReturnValue
                        Case -1
                        Case -2

                    End Select
                Else
                    If Len(contactItem.businessAddressStreet) > 0 Or Len(contactItem.businessAddressState) > 0 Or Len(contactItem.businessAddressCity) > 0 Then
                        updateAddress(contactItem.applicationItemKey, contactItem.businessAddressStreet, contactItem.businessAddressStreet2, contactItem.businessAddressStreet3, contactItem.businessAddressCity, contactItem.businessAddressState, contactItem.businessAddressPostalCode, contactItem.businessAddressCountry, 1, 1, "Default Business")
                    Else
                        deleteAddress(contactItem.applicationItemKey, 1)
                    End If
                    If Len(contactItem.homeAddressStreet) > 0 Or Len(contactItem.homeAddressState) > 0 Or Len(contactItem.homeAddressCity) > 0 Then
                        updateAddress(contactItem.applicationItemKey, contactItem.homeAddressStreet, contactItem.homeAddressStreet2, contactItem.homeAddressStreet3, contactItem.homeAddressCity, contactItem.homeAddressState, contactItem.homeAddressPostalCode, contactItem.homeAddressCountry, 1, 2, "Default Home")
                    Else
                        deleteAddress(contactItem.applicationItemKey, 2)
                    End If
                    If Len(contactItem.otherAddressStreet) > 0 Or Len(contactItem.otherAddressState) > 0 Or Len(contactItem.otherAddressCity) > 0 Then
                        updateAddress(contactItem.applicationItemKey, contactItem.otherAddressStreet, contactItem.otherAddressStreet2, contactItem.otherAddressStreet3, contactItem.otherAddressCity, contactItem.otherAddressState, contactItem.otherAddressPostalCode, contactItem.otherAddressCountry, 1, 3, "Default Other")
                    Else
                        deleteAddress(contactItem.applicationItemKey, 3)
                    End If
                End If
            End If

        Catch ex As Exception
            u.EmailError("Error on Sync", ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one event into the application. The target folder must load and allow editing;
    ''' otherwise 404 or 403 is recorded. In the Exchange and Google modes the event is first tied
    ''' to a master. A UID already inserted in this run gives its master key, and a child (instance
    ''' type 3) is looked up by UID, taking the master's attendees and folder. After a successful
    ''' insert the UID is registered, and any exDate list produces exception children.
    ''' </summary>
    Private Sub dorlemexAddEvent(ByRef eventItem As icsParserEventProperties, ByVal targetFolder As Folder, ByVal app As String)


        Try

            Dim cs = New CalendarSync(userKey, companyKey, app, 35)
            Dim cp As CalendarSyncEvent
            Dim csf As CalendarSyncFolder = cs.getFolder(targetFolder.applicationCMFolderKey)
            Dim calendarFolderKey As Int64

            If csf.folderLoaded Then
                If Not csf.canEdit Then
                    addError(StatusCodes.FORBIDDEN)
                    Exit Sub
                End If
            Else
                addError(StatusCodes.NOT_FOUND)
                Exit Sub
            End If

            calendarFolderKey = csf.CMFolderKey

            If app = MODE_EXCHANGE Or app = MODE_EXCHANGE2010 Or app = MODE_EXCHANGE2013 Or app = MODE_EXCHANGE2016 Or app = MODE_GOOGLE Then
                ' Any later item whose UID is already registered is stored as belonging to that
                ' master, whatever its instance type.
                If (eventParentChild.ContainsKey(eventItem.UID)) Then
                    eventItem.parentApplicationItemKey = eventParentChild(eventItem.UID)
                ElseIf eventItem.exchangeInstanceType = 3 Then
                    If app = MODE_EXCHANGE2010 Or app = MODE_EXCHANGE2013 Or app = MODE_EXCHANGE2016 Then
                        cp = cs.getEventByUID(eventItem.UID, calendarFolderKey, True, MODE_EXCHANGE)
                    Else
                        cp = cs.getEventByUID(eventItem.UID, calendarFolderKey, False)
                    End If

                    If cp IsNot Nothing Then
                        eventItem.parentApplicationItemKey = cp.calendarKey
                        eventItem.existingAttendees = cp.attendeesArray
                        calendarFolderKey = cp.actualFolderKey
                        eventItem.userCMFolderKey = csf.CMFolderKey
                    End If
                End If
            End If

            u.logToFile("   >>>    calling calsync insert  " & eventItem.subject, 3, LOG_FILE)

            If cs.insertEvent(eventItem, calendarFolderKey, eventItem.UID) Then
                ' A key still at 0 after a reported success is recorded as a failure.
                If eventItem.applicationItemKey = 0 Then
                    addError("Cannot add calendar item to DORLEMEX")
                Else

                    ' First registration wins: a master registers its own key, and a child
                    ' registers its parent's key.
                    If Not eventParentChild.ContainsKey(eventItem.UID) Then
                        If eventItem.parentApplicationItemKey > 0 Then
                            eventParentChild.Add(eventItem.UID, eventItem.parentApplicationItemKey)
                        Else
                            eventParentChild.Add(eventItem.UID, eventItem.applicationItemKey)
                        End If
                    End If

                    If eventItem.exDate.Length > 0 Then dorlemexExceptionEvents(eventItem, targetFolder, app)
                End If
            Else
                addError(StatusCodes.INTERNAL_SERVER_ERROR)
            End If

        Catch ex As Exception
            u.EmailError("Error on Sync", ex.Message & ex.StackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' Turns each excluded date of a recurring event into a child row that is inserted and then
    ''' deleted in the application. It also writes a tSyncItem row flagged deleted on both sides, so
    ''' the exclusion is tracked without a visible occurrence. Dates that already have a child row
    ''' under the parent are skipped.
    ''' </summary>
    Public Sub dorlemexExceptionEvents(ByVal parentEvent As icsParserEventProperties, ByVal folder As Folder, ByVal app As String)

        Dim childEvent As icsParserEventProperties
        ' exDate is split on the pipe character.
        Dim arEx() As String = parentEvent.exDate.Split(New Char() {"|"c})
        Dim dr As DataRow

        'delete all 'exceptions' and create new child appointments from arEx 
        For e = 0 To arEx.Length - 1
            d.RemoveParameters()
            'if we have an exception record where applicationitemkey (child/exception) is not a deleted child or exception delete it
            dr = d.ExecuteDataRow(CommandType.Text, "SELECT * FROM tCalendar (NOLOCK) WHERE ParentKey = " & parentEvent.applicationItemKey & " AND OriginalStart = '" & sqlText(arEx(e).ToString) & "'")

            ' No child row with this original start exists yet, judging by the DAL's Populated
            ' flag after the lookup.
            If Not d.Populated Then
                ' The child copies the parent's display fields and UID, and its parent key ties it
                ' to the master.
                childEvent = New icsParserEventProperties()
                childEvent.originalStart = arEx(e)
                childEvent.parentApplicationItemKey = parentEvent.applicationItemKey
                childEvent.eventEnd = parentEvent.eventEnd
                childEvent.eventStart = parentEvent.eventStart
                childEvent.subject = parentEvent.subject
                childEvent.location = parentEvent.location
                childEvent.description = parentEvent.description
                childEvent.isPrivate = parentEvent.isPrivate
                childEvent.showTimeAs = parentEvent.showTimeAs
                childEvent.allDay = parentEvent.allDay
                childEvent.UID = parentEvent.UID
                childEvent.existingAttendees = parentEvent.existingAttendees
                dorlemexAddEvent(childEvent, folder, app)
                ' The child is deleted right after insertion, with delRecurring set to True.
                dorlemexDelEvent(childEvent, True)
                ' Synthetic data store ID built from the child key and the parent's ID. Example:
                ' child key 501 and parent ID "abc" give "501-abc".
                childEvent.dataStoreItemID = childEvent.applicationItemKey & "-" & parentEvent.dataStoreItemID
                execUserData("insert tSyncItem (CompanyKey, ApplicationItemKey, ApplicationFolderKey, DataStoreItemID, DataStoreFolderID, DataStoreDeletion, ApplicationDeletion, LastSync ) Values ( " & companyKey & "," & childEvent.applicationItemKey.ToString & "," & folder.applicationCMFolderKey.ToString & ",'" & sqlText(childEvent.dataStoreItemID) & "','" & sqlText(folder.dataStoreFolderID) & "',1,1, GETDATE())") 'calendaritem is marked as deleted in dorlemex 
            End If


        Next

    End Sub

    ''' <summary>
    ''' Updates one existing event; only items with a positive key are processed. The stored event
    ''' supplies the UID, and the master is then loaded by UID in the current folder. The update
    ''' needs edit level 2, or 403 is recorded. Both outcomes go through addError: 204 on success,
    ''' 500 on failure. exDate entries create exception children, and recurring events with no
    ''' modified or deleted occurrences in the 2010+ or Google modes are queued for exception
    ''' cleanup.
    ''' </summary>
    Private Sub dorlemexUpdateEvent(ByVal eventItem As icsParserEventProperties, ByVal app As String)
        Dim cp As CalendarSyncEvent
        Dim saveToDB As Boolean = True


        Try

            Dim cs = New CalendarSync(userKey, companyKey, app, 35)

            If eventItem.applicationItemKey > 0 Then
                cp = cs.getEvent(eventItem.applicationItemKey)
                eventItem.UID = cp.UID
                If application = MODE_GOOGLE Then
                    ' In Google mode, a stored ShowTimeAs of 4 is carried over onto the incoming
                    ' item.
                    If cp.getEventData("ShowTimeAs", 2) = 4 Then
                        eventItem.showTimeAs = 4
                    End If
                End If

                'always pass in the parent as UID 
                If application = MODE_EXCHANGE Or application = MODE_EXCHANGE2010 Or application = MODE_EXCHANGE2013 Or application = MODE_EXCHANGE2016 Then
                    cp = cs.getEventByUID(eventItem.UID, syncCurrentFolder.applicationCMFolderKey, True, MODE_EXCHANGE)
                Else
                    cp = cs.getEventByUID(eventItem.UID, syncCurrentFolder.applicationCMFolderKey, True)
                End If

                If cp.eventLoaded Then
                    If cp.editLevel <> 2 Then
                        addError(403)
                        Exit Sub
                    End If

                    ' Google mode only updates the first attendee's status and passes saveToDB as
                    ' False.
                    If application = MODE_GOOGLE Then
                        cp.attendees.Rows(0)("status") = eventItem.attendeeStatus
                        saveToDB = False
                    End If
                    u.logToFile("   >>>    calling calsync update  " & eventItem.subject, 3, LOG_FILE)
                    If cs.updateEvent(eventItem, cp, Nothing, saveToDB) Then
                        addError(204)
                    Else
                        addError(500)
                    End If

                    If eventItem.exDate.Length > 0 Then
                        'assign cp.Attendees to existingAttendees 
                        eventItem.existingAttendees = cp.attendeesArray
                        dorlemexExceptionEvents(eventItem, syncCurrentFolder, app)
                    End If

                    If application = MODE_EXCHANGE2010 Or application = MODE_EXCHANGE2013 Or application = MODE_EXCHANGE2016 Or application = MODE_GOOGLE Then
                        If eventItem.recurring And (eventItem.modifiedOccurrences = 0 And eventItem.deletedOccurrences = 0) Then
                            exceptionCleanup.Add(eventItem.applicationItemKey, eventItem.applicationItemKey)
                        End If
                    End If

                End If

            End If

        Catch ex As Exception
            u.EmailError("Error on Sync", ex.Message & ex.StackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' Deletes only when the event delete preference is on; exceptions are emailed.
    ''' </summary>
    Private Sub dorlemexDeleteEvent(ByVal eventItem As icsParserEventProperties)

        Try

            If syncDeleteEvents Then
                dorlemexDelEvent(eventItem, False)
            End If

        Catch ex As Exception
            u.EmailError("Error on Sync", ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the event behind applicationItemKey. A key of 0 or less records 404, an edit level
    ''' other than 2 records 403, and a failed delete records 500. An event that does not load is
    ''' skipped without an error. delRecurring is passed through to the calendar layer.
    ''' </summary>
    Private Sub dorlemexDelEvent(ByVal eventItem As icsParserEventProperties, Optional ByVal delRecurring As Boolean = False)

        Dim cs = New CalendarSync(userKey, companyKey, application, 35)
        If eventItem.applicationItemKey > 0 Then
            Dim cp As CalendarSyncEvent = cs.getEvent(eventItem.applicationItemKey)
            If cp.eventLoaded Then
                If cp.editLevel <> 2 Then
                    addError(403)
                    Exit Sub
                End If

                If Not cs.deleteEvent(cp, delRecurring) Then addError(500)
            End If
        Else
            addError(404)
        End If

    End Sub


    Private Sub openConfigDB()

    End Sub


    Private Sub closeConfigDB()

    End Sub

    Private Function getConfigData(ByVal sql As String) As DataView

    End Function

    Private Sub execConfigData(ByVal sql As String)

    End Sub

    ''' <summary>
    ''' Reads the user's two sync delete preferences through sptPreferenceSyncGet. With no row, an
    ''' error is recorded, and the empty table makes startSync treat both preferences as off.
    ''' </summary>
    Private Function getConfiguration() As Hashtable
        Dim configView As DataView = New DataView
        Dim configRow As DataRow
        Dim ret As Integer = 0
        Dim hash As Hashtable = New Hashtable

        d.RemoveParameters()
        d.AddParameter("@userKey", userKey)
        configView = d.ExecuteDataView("sptPreferenceSyncGet")

        If configView.Count <= 0 Then
            addError("There was an error retrieving application configuration")
        Else
            configRow = configView.Table.Rows(0)
            hash.Add("syncDeleteContacts", u.OverrideNull(configRow("SyncDeletesContacts")))
            hash.Add("syncDeleteEvents", u.OverrideNull(configRow("SyncDeleteEvents")))
        End If

        Return hash

    End Function

    Private Sub openUserDB(ByVal userKey As Int64)

    End Sub


    Private Sub closeUserDB()

    End Sub

    ''' <summary>
    ''' Runs a text query. On exception, the SQL and the message are recorded and the function falls
    ''' through, returning Nothing, which callers test with IsNothing.
    ''' </summary>
    Private Function getUserData(ByVal sql As String) As DataView

        Try
            d.RemoveParameters()
            Return d.ExecuteDataView(CommandType.Text, sql)
        Catch ex As Exception
            addError("User database error executing '" & sql & "'. Details: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Failures are recorded, not thrown, so the commit loops carry on with the next item.
    ''' </summary>
    Private Sub execUserData(ByVal sql As String)

        Try
            d.RemoveParameters()
            d.ExecNonQuery(CommandType.Text, sql)
        Catch ex As Exception
            addError("User database error executing '" & sql & "'. Details: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. Example: it's
    ''' becomes it''s.
    ''' </summary>
    Private Function sqlText(ByVal value As String) As String

        Return Replace(value, "'", "''")

    End Function

    ''' <summary>
    ''' DBNull and Nothing both become an empty string. Other values are returned converted to
    ''' String; for example, 5 becomes "5".
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object) As String

        If IsDBNull(oValue) Then
            Return ""
        ElseIf IsNothing(oValue) Then
            Return ""
        Else
            Return oValue
        End If

    End Function

    ''' <summary>
    ''' The same test with a caller-chosen string fallback.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As String) As String

        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return oValue
        End If

    End Function

    ''' <summary>
    ''' Numeric variant: nulls give the fallback, and other values are rounded to RoundTo digits.
    ''' Example: 3.14159 gives 3.14 with the default of 2.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Double, Optional RoundTo As Int16 = 2) As Double

        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return Math.Round(oValue, RoundTo)
        End If

    End Function

    ''' <summary>
    ''' Variant with an Int64 fallback.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Int64) As Int64

        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return oValue
        End If

    End Function

    ''' <summary>
    ''' Variant with a Date fallback, used for the calendar start when the join finds no row.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Date) As Date

        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return oValue
        End If

    End Function

    ''' <summary>
    ''' Object fallback for values of any other type.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Object) As Object

        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return oValue
        End If

    End Function

    ''' <summary>
    ''' Gate for every public operation. Without init, it records an error and returns False,
    ''' leaving result as it was. Otherwise it starts a fresh result table and clears the error
    ''' list, so each call reports only its own errors.
    ''' </summary>
    Private Function initRequest() As Boolean

        If Not initialized Then
            addError("Core Services were not successfully initialized")
            Return False
        Else
            result = New Hashtable
            clearErrors()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Adds or overwrites, so a key set twice keeps the last value.
    ''' </summary>
    Private Sub addResult(ByVal key As String, ByRef value As Object)

        If Not result.ContainsKey(key) Then
            result.Add(key, value)
        Else
            result(key) = value
        End If

    End Sub

    ''' <summary>
    ''' Finalises the result. A fatal flag adds "fatalErrors". When errors exist, the shared list
    ''' itself is stored under "errors", so a later clearErrors on this instance also empties the
    ''' list the caller holds.
    ''' </summary>
    Private Function setResult() As Hashtable

        If syncHasFatalErrors Then
            result.Add("fatalErrors", True)
        End If

        If errorsExist() Then
            If result.ContainsKey("errors") Then
                result("errors").Add(errors)
            Else
                result.Add("errors", errors)
            End If
        End If

        Return result

    End Function

    Private Sub addError(ByVal message As String)
        errors.Add(message)
    End Sub

    Private Sub clearErrors()
        errors.Clear()
    End Sub

    Private Function errorsExist() As Boolean

        If errors.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Copies the errors of the last helper table into the shared list and reports whether there
    ''' were any. It reads the returnResult field, so it must come right after the helper call it
    ''' checks.
    ''' </summary>
    Private Function returnErrors() As Boolean

        If returnResult.ContainsKey("errors") Then
            appendErrors(returnResult("errors"))
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub appendErrors(ByRef returnErrors As ArrayList)

        For i = 0 To returnErrors.Count - 1
            addError(returnErrors(i))
        Next

    End Sub

    ''' <summary>
    ''' Converts a stored value to the user's local time as text. It uses the user zone when init
    ''' received one and the company zone otherwise, and a null or blank value is returned as blank
    ''' text. Example: userTimeZoneIndex 0 and timeZoneIndex 7 convert with zone 7.
    ''' </summary>
    Private Function assignDate(ByVal value As Object) As String

        Dim userTZIndx As Int64

        If userTimeZoneIndex = 0 Then
            userTZIndx = timeZoneIndex
        Else
            userTZIndx = userTimeZoneIndex
        End If

        If u.OverrideNull(value) = "" Then
            Return u.OverrideNull(value)
        Else
            Return u.ToLocalTime(value, userTZIndx).ToString
        End If



    End Function

    ''' <summary>
    ''' Per-side classification written to applicationSyncAction and dataStoreSyncAction; 0 means
    ''' not yet classified.
    ''' </summary>
    Public Const ACTION_FOLDER_DELETE As Integer = 1
    Public Const ACTION_ITEM_UPDATE As Integer = 2
    Public Const ACTION_ITEM_ADD As Integer = 3
    Public Const ACTION_ITEM_DELETE As Integer = 4
    Public Const ACTION_ITEM_MARK_DELETE As Integer = 5
    Public Const ACTION_ITEM_PROCESSED As Integer = 6
    ''' <summary>
    ''' Final per-pair decision written to updateAction. The numbers overlap with the ACTION_ values
    ''' (both folder deletes are 1) but live in a different field, and 4 is not used.
    ''' </summary>
    Public Const UPDATE_FOLDER_DELETE As Integer = 1
    Public Const UPDATE_APP_ITEM_UPDATE As Integer = 2
    Public Const UPDATE_DS_ITEM_UPDATE As Integer = 3
    Public Const UPDATE_APP_ITEM_ADD As Integer = 5
    Public Const UPDATE_DS_ITEM_ADD As Integer = 6
    Public Const UPDATE_APP_ITEM_DELETE As Integer = 7
    Public Const UPDATE_DS_ITEM_DELETE As Integer = 8
    Public Const UPDATE_APP_ITEM_MARK_DELETE As Integer = 9
    Public Const UPDATE_DS_ITEM_MARK_DELETE As Integer = 10
    Public Const UPDATE_NONE As Integer = 11
    ''' <summary>
    ''' Folder sync directions read in mingleItems and syncItems. Any other value, such as 0 from
    ''' getLocalList, matches no branch.
    ''' </summary>
    Public Const SYNC_DIRECTION_BOTH As Integer = 1
    Public Const SYNC_DIRECTION_APP_TO_DATASTORE As Integer = 2
    Public Const SYNC_DIRECTION_DATASTORE_TO_APP As Integer = 3
    ''' <summary>
    ''' Folder types on which the contact and event logic branch.
    ''' </summary>
    Public Const FOLDER_TYPE_CONTACTS As Integer = 1
    Public Const FOLDER_TYPE_EVENTS As Integer = 2
    ''' <summary>
    ''' Mode strings, compared with the application passed to init and the mode given to
    ''' syncFolderBegin.
    ''' </summary>
    Public Const MODE_GOOGLE As String = "Google"
    Public Const MODE_GOOGLECONTACTS As String = "GoogleContacts"
    Public Const MODE_EXCHANGE As String = "Exchange"
    Public Const MODE_EXCHANGE2010 As String = "Exchange2010"
    Public Const MODE_EXCHANGE2013 As String = "Exchange2013"
    Public Const MODE_EXCHANGE2016 As String = "Exchange2016"

    ''' <summary>
    ''' Address kinds matching the mode argument of the address helpers: 1 selects AddressKey, 2
    ''' HomeAddressKey and 3 OtherAddressKey in tUser.
    ''' </summary>
    Public Const MODE_ADDRESS_BIZ As Integer = 1
    Public Const MODE_ADDRESS_HOME As Integer = 2
    Public Const MODE_ADDRESS_OTHER As Integer = 3
    ''' <summary>
    ''' File name given to every u.logToFile call in this class.
    ''' </summary>
    Public Const LOG_FILE As String = "exchangeSync.wjlog"

End Class

End Namespace
