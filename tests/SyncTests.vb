Imports GALTEVIO.Framework
Imports GALTEVIO.Framework.Sync

''' <summary>
''' The Exchange and Google sync engine (Sync.Core), driven as the sync client drives it: a session, then
''' each folder with the items the client read from its store. User 10001 syncs with the delete preferences off,
''' 10002 with them on; 10003 organizes events. Each test resets its own folder (10100-10499).
''' </summary>
Public Class SyncTests

    Public Sub New()
        Sql("INSERT IGNORE INTO tUser (UserKey, CompanyKey, FirstName, LastName, Email, TimeZoneIndex) VALUES (10001, 1, 'Sam', 'Sync', 'sam@sync.example', 35), " &
                "(10002, 1, 'Dee', 'Delete', 'dee@sync.example', 35), (10003, 1, 'Otto', 'Organizer', 'otto@sync.example', 35)",
            "REPLACE INTO tUserPreference (UserKey, SyncDeletesContacts, SyncDeleteEvents) VALUES (10002, 1, 1)")
        WebContext(registered:=False)
    End Sub

    Private Function Session(Optional ByVal user As Long = 10001, Optional ByVal application As String = Core.MODE_EXCHANGE) As Core
        Dim c As New Core
        c.init(user, 1, 35, application, Nothing, New Address)
        Assert.Null(c.startSync()("errors"))
        Return c
    End Function

    ''' <summary>A contacts folder emptied of earlier runs' contacts and truth rows.</summary>
    Private Function Contacts(ByVal key As Long) As Folder
        Sql("DELETE FROM tSyncItem WHERE ApplicationFolderKey = " & key, "DELETE FROM tUser WHERE CMFolderKey = " & key)
        Return New Folder With {.applicationCMFolderKey = key, .folderType = Core.FOLDER_TYPE_CONTACTS, .dataStoreFolderID = "contacts",
                                .syncDirection = Core.SYNC_DIRECTION_BOTH, .firstSync = True}
    End Function

    Private Sub AppContact(ByVal key As Long, ByVal folder As Long, ByVal first As String, ByVal phone As String, ByVal modified As String, Optional ByVal truthID As String = Nothing)
        Sql("INSERT INTO tUser (UserKey, OwnerCompanyKey, CMFolderKey, FirstName, LastName, Email, Phone1, LastModified) VALUES (" &
            key & ", 1, " & folder & ", '" & first & "', 'Lee', '" & first.ToLower & "@x.example', '" & phone & "', '" & modified & "')")
        If truthID IsNot Nothing Then
            Sql("INSERT INTO tSyncItem (CompanyKey, ApplicationItemKey, ApplicationFolderKey, DataStoreItemID, DataStoreFolderID, LastSync) VALUES (1, " &
                key & ", " & folder & ", '" & truthID & "', 'contacts', '2024-02-01')")
        End If
    End Sub

    Private Function StoreContact(ByVal id As String, ByVal first As String, Optional ByVal phone As String = "", Optional ByVal modified As Date = #1/1/2024#) As Contact
        Return New Contact With {.dataStoreItemID = id, .firstName = first, .lastName = "Lee", .email = first.ToLower & "@x.example", .businessPhone = phone, .lastSync = modified}
    End Function

    ''' <summary>One folder synced with the items the client read; every item counts as still in the store.</summary>
    Private Function Run(ByVal c As Core, ByVal folder As Folder, ByVal mode As String, ByVal ParamArray items() As ISyncItem) As Hashtable
        Dim check As New Hashtable
        For Each item As ISyncItem In items
            check(item.dataStoreItemID) = item
        Next
        Return c.syncFolderBegin(folder, False, New ArrayList(items), mode, check)
    End Function

    ' A session opens with the user's preferences (an unknown user has none), gives the client its lists, syncs a
    ' folder in a mode it has no sync for, then one without a check list, and endSync clears the Active flags of
    ' its company's truth rows in the folders it synced.
    <Fact>
    Public Sub SessionOpensListsAndCloses()
        Dim unknown As New Core
        unknown.init(10999, 1, 35, Core.MODE_GOOGLE, Nothing, New Address)
        Assert.Equal("There was an error retrieving application configuration", unknown.startSync()("errors")(0))

        Dim c As Core = Session()
        Assert.Null(c.syncFolderBegin(Contacts(10101), False, New ArrayList, "Outlook")("errors"))
        Sql("DELETE FROM tFolder", "INSERT INTO tFolder (ApplicationCMFolderKey, DataStoreFolderID, FolderType, LastSync, SyncDirection) VALUES " &
            "(10101, 'contacts', 1, '2024-02-01', 1), (10102, NULL, 2, NULL, 1)")
        Dim local As Folder = DirectCast(c.getLocalList()("folders"), ArrayList).Cast(Of Folder).Single()
        Assert.Equal({10101L, Core.FOLDER_TYPE_CONTACTS}, {local.applicationCMFolderKey, local.folderType})
        Assert.Equal("contacts", local.dataStoreFolderID)
        Assert.Equal(2, c.getFolders()("folderList").Count)
        Assert.True(c.getServerList()("serverList").Contains(Core.MODE_GOOGLE))
        Dim synced As Folder = Contacts(10101)
        Assert.Null(c.syncFolderBegin(synced, False, New ArrayList From {StoreContact("s1", "Sue")})("errors"))
        Sql("DELETE FROM tSyncItem WHERE ApplicationFolderKey = 10102",
            "INSERT INTO tSyncItem (CompanyKey, ApplicationItemKey, ApplicationFolderKey, Active) VALUES (2, 10191, 10101, 1), (1, 10192, 10102, 1)")
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM tSyncItem WHERE Active = 1 AND ApplicationFolderKey IN (10101, 10102)"))
        Assert.Null(c.endSync(New ArrayList From {synced})("errors"))
        Assert.Equal("10191,10192", Scalar("SELECT GROUP_CONCAT(ApplicationItemKey ORDER BY ApplicationItemKey) FROM tSyncItem WHERE Active = 1 AND ApplicationFolderKey IN (10101, 10102)"))
        Assert.Null(c.dispose()("errors"))
    End Sub

    ' Two store contacts and one application contact end on both sides with three truth rows; a second run
    ' with nothing changed gives the client nothing.
    <Fact>
    Public Sub ContactsSyncBothWays()
        Dim folder As Folder = Contacts(10201)
        AppContact(10211, 10201, "Carl", "555", "2024-01-01")
        Dim c As Core = Session()
        Dim first As Hashtable = Run(c, folder, Core.MODE_EXCHANGE, StoreContact("c1", "Ann"), StoreContact("c2", "Bob"))
        Assert.Equal(10211L, DirectCast(first("add")(0), Contact).applicationItemKey)
        Assert.Empty(first("update"))
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM tUser WHERE CMFolderKey = 10201"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM tSyncItem s JOIN tUser u ON u.UserKey = s.ApplicationItemKey WHERE s.ApplicationFolderKey = 10201 AND s.DataStoreItemID IN ('c1', 'c2')"))

        Dim commit As Hashtable = c.syncFolderClientCommit(New Hashtable From {{1, New TruthItem With {.updateAction = Core.UPDATE_DS_ITEM_ADD,
            .applicationItemKey = 10211, .applicationFolderKey = 10201, .dataStoreItemID = "c3", .dataStoreFolderID = "contacts"}}})
        Assert.Null(commit("errors"))
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM tSyncItem WHERE ApplicationFolderKey = 10201"))

        folder.firstSync = False
        Dim second As Hashtable = Run(Session(), folder, Core.MODE_EXCHANGE, StoreContact("c1", "Ann"), StoreContact("c2", "Bob"), StoreContact("c3", "Carl", "555"))
        Assert.Empty(second("add"))
        Assert.Empty(second("update"))
        Assert.Empty(second("delete"))
    End Sub

    ' Changed on both sides since the last sync: the newer side wins, to the store (update) or into the contact row.
    <Fact>
    Public Sub NewerSideWinsWhenBothChanged()
        Dim folder As Folder = Contacts(10221)
        AppContact(10231, 10221, "Ann", "111", "2024-03-01", "a1")
        AppContact(10232, 10221, "Dan", "333", "2024-03-01", "a2")
        Dim result As Hashtable = Run(Session(), folder, Core.MODE_EXCHANGE, StoreContact("a1", "Ann", "222", #2/15/2024#), StoreContact("a2", "Dan", "444", #4/1/2024#))
        Dim toStore As Contact = DirectCast(result("update"), ArrayList).Cast(Of Contact).Single()
        Assert.Equal(10231L, toStore.applicationItemKey)
        Assert.Equal("111", toStore.businessPhone)
        Assert.Equal("444", Scalar("SELECT Phone1 FROM tUser WHERE UserKey = 10232"))
        Assert.Equal("111", Scalar("SELECT Phone1 FROM tUser WHERE UserKey = 10231"))
    End Sub

    ' A contact deleted in the store is deleted in the application only under the delete preference; either way its
    ' truth row records the store's deletion.
    <Fact>
    Public Sub StoreDeletionFollowsThePreference()
        Dim kept As Folder = Contacts(10241)
        AppContact(10251, 10241, "Kim", "", "2024-01-01", "d1")
        Run(Session(10001), kept, Core.MODE_EXCHANGE)
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tUser WHERE UserKey = 10251"))

        Dim deleted As Folder = Contacts(10242)
        AppContact(10252, 10242, "Del", "", "2024-01-01", "d2")
        Run(Session(10002), deleted, Core.MODE_EXCHANGE)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tUser WHERE UserKey = 10252"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM tSyncItem WHERE DataStoreDeletion = 1 AND ApplicationItemKey IN (10251, 10252)"))
    End Sub

    ' A contact the store added is written with its business address; updated without one, the address goes.
    <Fact>
    Public Sub ContactIsAddedAndUpdatedWithItsAddress()
        Dim folder As Folder = Contacts(10261)
        Dim c As Core = Session()
        Dim ann As Contact = StoreContact("x1", "Ann")
        ann.businessAddressStreet = "1 Main St"
        ann.businessAddressCity = "Springfield"
        Dim added As Hashtable = c.sendApplicationUpdates(New Hashtable From {{"folder", folder}, {"add", New ArrayList From {ann}}})
        Dim key As Long = added("add")("x1")
        Assert.Equal("Ann|1 Main St|Springfield", Scalar("SELECT CONCAT_WS('|', u.FirstName, a.Address1, a.City) FROM tUser u JOIN tAddress a ON a.AddressKey = u.AddressKey WHERE u.CMFolderKey = 10261 AND u.UserKey = " & key))

        ann.businessAddressStreet = ""
        ann.businessAddressCity = ""
        ann.mobilePhone = "777"
        c.dorlemexUpdateContact(ann, folder)
        Assert.Equal("777|", Scalar("SELECT CONCAT(Cell, '|', IFNULL(AddressKey, '')) FROM tUser WHERE UserKey = " & key))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tAddress WHERE Entity = 'tUser' AND EntityKey = " & key))
    End Sub

    ''' <summary>A calendar of 10001 emptied of earlier runs' events and truth rows.</summary>
    Private Function Calendar(ByVal key As Long, Optional ByVal linked As Boolean = False) As Folder
        Sql("INSERT IGNORE INTO tCMFolder (CMFolderKey, CompanyKey, UserKey, FolderName, GoogleSyncFolderKey) VALUES (" & key & ", 1, 10001, 'Sync " & key & "', " & If(linked, "1", "NULL") & ")",
            "DELETE FROM tSyncItem WHERE ApplicationFolderKey = " & key,
            "DELETE FROM tCalendar WHERE CalendarKey IN (SELECT CalendarKey FROM tCalendarAttendee WHERE CMFolderKey = " & key & ")",
            "DELETE FROM tCalendarAttendee WHERE CMFolderKey = " & key)
        WebContext(registered:=True)
        Return New Folder With {.applicationCMFolderKey = key, .folderType = Core.FOLDER_TYPE_EVENTS, .dataStoreFolderID = "primary", .syncDirection = Core.SYNC_DIRECTION_BOTH}
    End Function

    ''' <summary>An event organized by organizer in 2030, with 10001 in calendar folder as organizer or attendee.</summary>
    Private Sub AppEvent(ByVal key As Long, ByVal folder As Long, ByVal subject As String, ByVal organizer As Long)
        Sql("DELETE FROM tCalendarAttendee WHERE CalendarKey = " & key,
            "REPLACE INTO tCalendar (CalendarKey, CompanyKey, Subject, EventStart, EventEnd, ShowTimeAs, LastModified) VALUES (" & key & ", 1, '" & subject & "', '2030-01-10 09:00', '2030-01-10 10:00', 2, '2024-05-01')",
            "INSERT INTO tCalendarAttendee (CalendarKey, Entity, EntityKey, Status, CMFolderKey) VALUES (" & key & ", 'Organizer', " & organizer & ", 2, " & If(organizer = 10001, folder, 10499) & ")")
        If organizer <> 10001 Then Sql("INSERT INTO tCalendarAttendee (CalendarKey, Entity, EntityKey, Status, CMFolderKey) VALUES (" & key & ", 'Attendee', 10001, 0, " & folder & ")")
    End Sub

    ' An event from Google goes into the calendar and the calendar's event to the client, whose commit
    ' stores the truth row and the event's Google UID.
    <Fact>
    Public Sub CalendarSyncsBothWaysAndTheCommitStoresTheGoogleUID()
        Dim folder As Folder = Calendar(10301)
        folder.firstSync = True
        AppEvent(10311, 10301, "Planning", 10001)
        Dim standup As New icsParserEventProperties With {.dataStoreItemID = "g1", .UID = "g1@google", .subject = "Standup", .eventStart = #1/11/2030 9:00:00 AM#, .eventEnd = #1/11/2030 9:15:00 AM#, .lastSync = #1/1/2024#}
        Dim c As Core = Session(application:=Core.MODE_GOOGLE)
        Dim result As Hashtable = Run(c, folder, Core.MODE_GOOGLE, standup)
        Assert.Null(result("errors"))
        Assert.Equal(10311L, DirectCast(result("add")(0), icsParserEventProperties).applicationItemKey)
        Assert.Equal(standup.applicationItemKey, Scalar("SELECT c.CalendarKey FROM tCalendar c JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey WHERE a.CMFolderKey = 10301 AND c.UID = 'g1@google'"))
        Assert.Equal("g1", Scalar("SELECT DataStoreItemID FROM tSyncItem WHERE ApplicationFolderKey = 10301 AND ApplicationItemKey = " & standup.applicationItemKey))

        Dim commit As Hashtable = c.syncFolderClientCommit(New Hashtable From {{1, New TruthItem With {.updateAction = Core.UPDATE_DS_ITEM_ADD,
            .applicationItemKey = 10311, .applicationFolderKey = 10301, .dataStoreItemID = "g2", .dataStoreFolderID = "primary", .uid = "g2@google"}}})
        Assert.Null(commit("errors"))
        Assert.Equal("g2@google", Scalar("SELECT GoogleUID FROM tCalendar WHERE CalendarKey = 10311"))
        Assert.Equal("g2", Scalar("SELECT DataStoreItemID FROM tSyncItem WHERE ApplicationFolderKey = 10301 AND ApplicationItemKey = 10311"))
    End Sub

    ' On a first sync an event of the calendar pairs with the store's event of its UID, and the store's other new
    ' events go in as well.
    <Fact>
    Public Sub FirstCalendarSyncPairsAnEventAndAddsTheStoresNewOnes()
        Dim folder As Folder = Calendar(10321)
        folder.firstSync = True
        AppEvent(10331, 10321, "Review", 10001)
        Sql("UPDATE tCalendar SET UID = 'p1@google' WHERE CalendarKey = 10331")
        Dim store = Function(id As String, subject As String, day As Integer) New icsParserEventProperties With {.dataStoreItemID = id, .UID = id & "@google", .subject = subject,
            .eventStart = New Date(2030, 1, day, 9, 0, 0), .eventEnd = New Date(2030, 1, day, 10, 0, 0), .lastSync = #6/1/2024#}
        Dim result As Hashtable = Run(Session(application:=Core.MODE_GOOGLE), folder, Core.MODE_GOOGLE, store("n1", "Lunch", 12), store("n2", "Retro", 12), store("p1", "Review", 10))
        Assert.Null(result("errors"))
        Assert.Equal("Lunch,Retro,Review", Scalar("SELECT GROUP_CONCAT(c.Subject ORDER BY c.Subject) FROM tCalendar c JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey WHERE a.CMFolderKey = 10321"))
    End Sub

    ' A store event like a calendar event whose paired store item is gone from the store is not added as another event.
    <Fact>
    Public Sub StoreEventLikeOnePairedWithAGoneItemIsNotAdded()
        Dim folder As Folder = Calendar(10341)
        AppEvent(10351, 10341, "Sprint", 10001)
        Sql("INSERT INTO tSyncItem (CompanyKey, ApplicationItemKey, ApplicationFolderKey, DataStoreItemID, DataStoreFolderID, LastSync) VALUES (1, 10351, 10341, 'old1', 'primary', '2024-06-01')")
        Run(Session(application:=Core.MODE_GOOGLE), folder, Core.MODE_GOOGLE, New icsParserEventProperties With {.dataStoreItemID = "new1", .subject = "Sprint",
            .eventStart = #1/10/2030 9:00:00 AM#, .eventEnd = #1/10/2030 10:00:00 AM#, .lastSync = #6/1/2024#})
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tCalendarAttendee WHERE CMFolderKey = 10341"))
    End Sub

    ' One Exchange session syncs a contacts folder, commits a contact (whose key is also an event's: the event
    ' keeps its UID), then a calendar folder whose event goes to the client.
    <Fact>
    Public Sub OneSessionSyncsContactsThenACalendar()
        Dim contactsFolder As Folder = Contacts(10271)
        Dim calendarFolder As Folder = Calendar(10371)
        AppContact(10281, 10271, "Eve", "", "2024-01-01")
        AppEvent(10281, 10371, "Shared key", 10001)
        Dim c As Core = Session(application:=Core.MODE_EXCHANGE2010)
        Assert.Null(Run(c, contactsFolder, Core.MODE_EXCHANGE, StoreContact("k1", "Kai"))("errors"))
        Assert.Null(c.syncFolderClientCommit(New Hashtable From {{1, New TruthItem With {.updateAction = Core.UPDATE_DS_ITEM_ADD,
            .applicationItemKey = 10281, .applicationFolderKey = 10271, .dataStoreItemID = "k2", .dataStoreFolderID = "contacts", .uid = "k2@exchange"}}})("errors"))
        Assert.IsType(Of DBNull)(Scalar("SELECT Exchange2010UID FROM tCalendar WHERE CalendarKey = 10281"))

        Dim events As Hashtable = Run(c, calendarFolder, Core.MODE_EXCHANGE2010)
        Assert.Null(events("errors"))
        Assert.Equal(10281L, DirectCast(events("add")(0), icsParserEventProperties).applicationItemKey)
    End Sub

    ' SyncManager (through an answer to an invitation): the queued answer on an event of a linked calendar is handed
    ' to the sync engine, whose next sync of that calendar gives the event to the client as changed.
    <Fact>
    Public Sub AnswerOnALinkedCalendarReachesTheNextSync()
        Dim folder As Folder = Calendar(10401, linked:=True)
        AppEvent(10411, 10401, "Offsite", 10003)
        Sql("DELETE FROM tSyncCalendar WHERE CalendarKey = 10411",
            "INSERT INTO tSyncItem (CompanyKey, ApplicationItemKey, ApplicationFolderKey, DataStoreItemID, DataStoreFolderID, LastSync) VALUES (1, 10411, 10401, 'e1', 'primary', '2024-06-01')")
        Dim cm As CalendarManager = Behind(New CalendarManager)
        cm.userKey = 10001
        Dim answer As New ASObject From {{"CalendarKey", 10411}, {"Subject", "Offsite"}, {"OrganizerKey", 10003}, {"DBEventStart", "2030-01-10 09:00"},
                                         {"DBEventEnd", "2030-01-10 10:00"}, {"AttendeeStatus", 2}}
        cm.updateAttendance(Request("application", "wmjcalendarmanager", "event", answer, "status", 2))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tSyncCalendar WHERE Processed = 0 AND CalendarKey = 10411"))

        Dim stored As New icsParserEventProperties With {.dataStoreItemID = "e1", .subject = "Offsite", .eventStart = #1/10/2030 9:00:00 AM#, .eventEnd = #1/10/2030 10:00:00 AM#, .lastSync = #5/1/2024#}
        Dim result As Hashtable = Run(Session(application:=Core.MODE_GOOGLE), folder, Core.MODE_GOOGLE, stored)
        Assert.Equal(10411L, DirectCast(result("update")(0), icsParserEventProperties).applicationItemKey)
    End Sub

End Class
