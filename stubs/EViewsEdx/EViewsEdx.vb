' Stand-in for the host program's EDX interface library: the interfaces that DatastreamEDX
' implements, with exactly the members it implements, and the enums its callers pass. The host
' itself is not rebuilt; the example program in example/ plays its part. Namespace EViewsEdx
' comes from the project's root namespace.
Public Enum OpenCreateMode
    OpenExisting
End Enum

Public Enum ReadWriteMode
    ReadOnlyAccess
End Enum

' Passed by nothing here: an enum needs one member.
Public Enum DbFormat
    Native
End Enum

' Passed by nothing here: an enum needs one member.
Public Enum WriteType
    Overwrite
End Enum

Public Interface IDatabaseManager
    Sub AdjustSearchNamePattern(ByRef objectIdPattern As String)
    Sub Close()
    Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean
    Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean
    Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean
    Function GetAttributes(clientInfo As String) As Object
    Function GetDatabaseIds(server As String, username As String, password As String) As Object
    Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase
    Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean
    Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean
    Sub SetPreferences(prefs As String)
End Interface

Public Interface IDatabase
    Sub BeginWrite(ByVal label As String)
    Sub Close()
    Sub CopyObject(ByVal srcObjectId As String, ByRef destObjectId As String, Optional ByVal overwrite As Boolean = False)
    Sub DeleteObject(ByVal objectId As String)
    Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object
    Sub EndWrite(ByVal reserved As Integer)
    Function GetAttributes() As Object
    Function GetCommandIds() As Object
    Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String, ByRef scanForCustom As Boolean)
    Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
    Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object)
    Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
    Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String)
    Sub SearchAbort()
    Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String)
    Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object
    Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean
    Sub SetAttributes(ByVal attr As Object)
    Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As WriteType)
    Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As WriteType)
End Interface
