Namespace Sync
    ''' <summary>
    ''' A contact as a sync item (a tUser contact; applicationItemKey is its UserKey). Properties rather than
    ''' fields, and text never Nothing, since Core compares and copies items by reflection. Dates are text.
    ''' </summary>
    Public Class Contact
        Implements ISyncItem

        Public Property applicationItemKey As Long Implements ISyncItem.applicationItemKey
        ''' <summary>
        ''' TruthItem keeps the same pair of keys, this ID and applicationItemKey, for the row that
        ''' pairs the two sides.
        ''' </summary>
        Public Property dataStoreItemID As String = "" Implements ISyncItem.dataStoreItemID
        Public Property exchangeInstanceType As Integer Implements ISyncItem.exchangeInstanceType
        ''' <summary>
        ''' As a Date, this is Date.MinValue rather than Nothing until it is set, so an unset value
        ''' reads as the earliest possible time.
        ''' </summary>
        Public Property lastSync As Date Implements ISyncItem.lastSync
        Public Property itemAction As String = "" Implements ISyncItem.itemAction
        ''' <summary>
        ''' Like every text property here, it starts as "" and not Nothing, so reflection can
        ''' compare or copy it without a null check.
        ''' </summary>
        Public Property UID As String = "" Implements ISyncItem.UID
        Public Property firstName As String = ""
        Public Property middleName As String = ""
        Public Property lastName As String = ""
        Public Property salutation As String = ""
        Public Property title As String = ""
        Public Property company As String = ""
        Public Property department As String = ""
        Public Property email As String = ""
        Public Property businessPhone As String = ""
        Public Property homePhone As String = ""
        Public Property mobilePhone As String = ""
        Public Property businessFax As String = ""
        Public Property pager As String = ""
        Public Property assistantsName As String = ""
        Public Property assistantsPhone As String = ""
        ''' <summary>
        ''' Birthday and anniversary are kept as text, so nothing here checks their format, and ""
        ''' means no date.
        ''' </summary>
        Public Property birthday As String = ""
        Public Property anniversary As String = ""
        Public Property spouse As String = ""
        Public Property children As String = ""
        Public Property hobbies As String = ""
        Public Property notes As String = ""
        Public Property originalVCard As String = ""
        ''' <summary>
        ''' The business, home and other addresses each have the same seven parts: three street
        ''' lines, city, state, postal code and country.
        ''' </summary>
        Public Property businessAddressStreet As String = ""
        Public Property businessAddressStreet2 As String = ""
        Public Property businessAddressStreet3 As String = ""
        Public Property businessAddressCity As String = ""
        Public Property businessAddressState As String = ""
        Public Property businessAddressPostalCode As String = ""
        Public Property businessAddressCountry As String = ""
        Public Property homeAddressStreet As String = ""
        Public Property homeAddressStreet2 As String = ""
        Public Property homeAddressStreet3 As String = ""
        Public Property homeAddressCity As String = ""
        Public Property homeAddressState As String = ""
        Public Property homeAddressPostalCode As String = ""
        Public Property homeAddressCountry As String = ""
        Public Property otherAddressStreet As String = ""
        Public Property otherAddressStreet2 As String = ""
        Public Property otherAddressStreet3 As String = ""
        Public Property otherAddressCity As String = ""
        Public Property otherAddressState As String = ""
        Public Property otherAddressPostalCode As String = ""
        Public Property otherAddressCountry As String = ""
    End Class
End Namespace
