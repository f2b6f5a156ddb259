''' <summary>
''' Kind of a billing item. The numbers are the stored codes (Functions.NamesAttachmentsAndPasswords.vb ItemTypeName).
''' DORLEMEXWebDAV also compares WebDAV client item types with these values.
''' </summary>
Public Enum ItemType
    Purchase = 0
    Print = 1
    Broadcast = 2
End Enum
