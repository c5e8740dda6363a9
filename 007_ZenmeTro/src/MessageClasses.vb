Imports System.Runtime.InteropServices

''' <summary>
''' Returns the IPersistence helper to use for a given mail item.
''' </summary>
Public Interface IPersistenceFactory
    Function GetPersistenceHelper(ByVal mailItem As Object) As IPersistence
End Interface

Public Interface IPersistence

    Function GetPersistedEmailData(ByVal mailItem As Object) As IPersistenceData

    Function GetOrSetPersistedEmailData(ByVal mailItem As Object, Optional ByVal saveEmail As Boolean = False) As IPersistenceData

    ''' <summary>
    ''' Status values pass as Object, so callers and implementations must agree on the concrete
    ''' type.
    ''' </summary>
    Function GetTsEmailStatus(ByVal mailItem As Object) As Object

    Sub UpdateTsEmailStatus(ByVal mailItem As Object, ByVal emailStatus As Object)

    Sub AddTsEmailStatus(ByVal mailItem As Object, ByVal emailStatus As Object)

    Sub DeleteTsEmailStatus(ByVal mailItem As Object)

End Interface

Public Interface IPersistenceData
    Property SearchKey() As String
    Property EntryId() As String
    Property TsEmailId() As String
    Property MessageId() As String
    Property EmailHash() As String
    Property EmailHashVersion() As String

    ''' <summary>
    ''' Read-only, unlike the other members, so only an implementation can derive it.
    ''' </summary>
    ReadOnly Property UniqueEmailId() As String

End Interface

''' <summary>
''' COM interop declaration. InterfaceIsIUnknown binds methods by vtable slot, so their order here
''' must match the native interface.
''' </summary>
<ComImport(), Guid("00000114-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IOleWindow
    ''' <summary>
    ''' Returns the window handle through the out parameter.
    ''' </summary>
    Sub GetWindow(<Out> ByRef phwnd As IntPtr)
    ''' <summary>
    ''' Marshalled as a four-byte Win32 BOOL, not a one-byte value.
    ''' </summary>
    Sub ContextSensitiveHelp(<[In], MarshalAs(UnmanagedType.Bool)> ByVal fEnterMode As Boolean)
End Interface
