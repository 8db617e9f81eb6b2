' Declares the managed side of a native interface that takes checks, courses, items and table
' events: constants, enums and fixed-layout structures that mirror native records, plus Shared
' functions bound to DLL exports through DllImport. A caller builds an ItemEx, CheckEx or
' TableLocatorInformation with its Shared Create, which stamps Version and Size and fills its
' strings and arrays. The caller then passes the record ByRef to a function such as NewCheckEx,
' NewItemEx or TableLocatorEvent. Other imports take plain check, course and item numbers and
' Single amounts instead of records. Each import returns a numeric result to compare with the
' status constants, and the class itself holds no state.
Imports System.Runtime.InteropServices

''' <summary>
''' Has no instance fields; every constant, nested type and import is reached through the class
''' name.
''' </summary>
Public Class QsrPosi


#Region "Interface Versions"

    ''' <summary>
    ''' Each SDK version constant keeps the same high half and counts up in the low half, which
    ''' equals the last number of its name: 1_1_10 is &amp;H1001000A, whose low half &amp;H000A is
    ''' 10.
    ''' </summary>
    Public Const QSRPOSI_SDK_VERSION_1_1_1 As Integer = &H10010001
    Public Const QSRPOSI_SDK_VERSION_1_1_2 As Integer = &H10010002
    Public Const QSRPOSI_SDK_VERSION_1_1_3 As Integer = &H10010003
    Public Const QSRPOSI_SDK_VERSION_1_1_4 As Integer = &H10010004
    Public Const QSRPOSI_SDK_VERSION_1_1_5 As Integer = &H10010005
    Public Const QSRPOSI_SDK_VERSION_1_1_6 As Integer = &H10010006
    Public Const QSRPOSI_SDK_VERSION_1_1_7 As Integer = &H10010007
    Public Const QSRPOSI_SDK_VERSION_1_1_8 As Integer = &H10010008
    Public Const QSRPOSI_SDK_VERSION_1_1_9 As Integer = &H10010009
    Public Const QSRPOSI_SDK_VERSION_1_1_10 As Integer = &H1001000A
    Public Const QSRPOSI_SDK_VERSION_1_1_11 As Integer = &H1001000B
    Public Const QSRPOSI_SDK_VERSION_1_1_12 As Integer = &H1001000C
    Public Const QSRPOSI_SDK_VERSION_1_1_13 As Integer = &H1001000D
    Public Const QSRPOSI_SDK_VERSION_1_1_14 As Integer = &H1001000E
    Public Const QSRPOSI_SDK_VERSION_1_1_15 As Integer = &H1001000F
    Public Const QSRPOSI_SDK_VERSION_1_1_16 As Integer = &H10010010
    Public Const QSRPOSI_SDK_VERSION_1_1_17 As Integer = &H10010011

    ''' <summary>
    ''' Current version written into Version by every Create method in this file. It equals
    ''' QSRPOSI_SDK_VERSION_1_1_17, so adding a newer version constant does not change what Create
    ''' stamps until this value is updated too.
    ''' </summary>
    Public Const QSRPOSI_SDK_VERSION As Integer = &H10010011

#End Region


#Region "Status Codes"

    ''' <summary>
    ''' Success is zero, so a test for a non-zero result catches every failure listed here;
    ''' QSRPOSI_STATUS_EXCEPTION is the only negative code.
    ''' </summary>
    Public Const QSRPOSI_STATUS_SUCCESS As Integer = 0
    Public Const QSRPOSI_STATUS_NETWORKFAILURE As Integer = 1
    Public Const QSRPOSI_STATUS_INVALIDARGS As Integer = 2
    Public Const QSRPOSI_STATUS_TIMEOUT As Integer = 3
    Public Const QSRPOSI_STATUS_UNINITIALIZED As Integer = 4
    Public Const QSRPOSI_STATUS_NOTIMPLEMENTED As Integer = 255
    Public Const QSRPOSI_STATUS_EXCEPTION As Integer = -1

#End Region


#Region "Common Definitions"

    ''' <summary>
    ''' InitializeNetwork takes ports as UShort, and 32768 fits there. It would not fit in a Short,
    ''' whose maximum is 32767, so convert with CUShort rather than CShort when passing it.
    ''' </summary>
    Public Const QSRPOSI_DEFAULT_KDS_PORT As Integer = 32768
    ''' <summary>
    ''' The unit is whatever the timeout parameters of PingServer, GetActivityLevels,
    ''' ChangeActivityLevel and GetRuntimeInformation expect; nothing here converts it.
    ''' </summary>
    Public Const QSRPOSI_DEFAULT_TIMEOUT As Integer = 5

#End Region


#Region "Auto Size Constants"

    ''' <summary>
    ''' Element counts for the inline arrays in ItemEx. They feed both the MarshalAs SizeConst
    ''' values and the ReDim calls in ItemEx.Create, so the two stay equal when either constant
    ''' changes. ItemEx has exactly three modifier description fields, so raising MAX_MODIFIERS
    ''' alone adds ids without matching descriptions.
    ''' </summary>
    Public Const MAX_MODIFIERS As Integer = 3
    Public Const MAX_COOK_TIMES As Integer = 4

    ''' <summary>
    ''' Character capacities of the text fields. Each structure adds 1 in its SizeConst to leave
    ''' room for a terminating null, so a 30-character TableName occupies 31 UTF-16 characters, 62
    ''' bytes, inline.
    ''' </summary>
    Public Const COURSE_NAME_LENGTH As Integer = 20
    Public Const SERVER_NAME_LENGTH As Integer = 30
    Public Const CUSTOMER_NAME_LENGTH As Integer = 30
    Public Const TABLE_NAME_LENGTH As Integer = 30
    Public Const DESTINATION_NAME_LENGTH As Integer = 30
    Public Const ITEM_DESCRIPTION_LENGTH As Integer = 20
    Public Const MODIFIER_DESCRIPTION_LENGTH As Integer = 20

    Public Const ITEM2_DESCRIPTION_LENGTH As Integer = 50
    Public Const MODIFIER2_DESCRIPTION_LENGTH As Integer = 50

    Public Const ITEMEX_DESCRIPTION_LENGTH As Integer = 50
    Public Const ITEMEX_MODIFITER_DESCRIPTION_LENGTH As Integer = 50

    Public Const MAX_ACTIVITY_LEVELS As Integer = 16
    ''' <summary>
    ''' ActivityLevel.Name reserves ACTIVITY_LEVEL_NAME_LENGTH + 1 = 41 characters. Nothing here
    ''' uses MAX_ACTIVITY_LEVELS to size the array passed to GetActivityLevels; the caller chooses
    ''' that length.
    ''' </summary>
    Public Const ACTIVITY_LEVEL_NAME_LENGTH As Integer = 40

    ''' <summary>
    ''' HostName in RuntimeInformation reserves 65 characters from this, which is 130 bytes under
    ''' the Unicode layout.
    ''' </summary>
    Public Const HOST_NAME_LENGTH As Integer = 64

#End Region


#Region "Types"

    ''' <summary>
    ''' Read back as an unsigned 32-bit value in RuntimeInformation.ClientMode; a number outside 0
    ''' to 2 still lands in the field but matches no member.
    ''' </summary>
    Public Enum ClientModes
        Primary = 0
        Backup = 1
        StandAlone = 2
    End Enum

    ''' <summary>
    ''' Only None is given a value and the others follow implicitly, so Guest is 1, Manager 2,
    ''' Runner 3 and Busser 4. Reordering the members changes the numbers sent in
    ''' TableLocatorInformation.AssetType.
    ''' </summary>
    Public Enum TableLocatorAssetTypes
        None = 0
        Guest
        Manager
        Runner
        Busser
    End Enum

#End Region


#Region "Enumerations"

    ''' <summary>
    ''' Numbering starts at 1, so the zero that a new ItemEx.Type holds is not a member.
    ''' ItemEx.Create does not set Type, which leaves it to the caller.
    ''' </summary>
    Public Enum ItemTypes
        FoodItem = 1
        ComboItem = 2
        PieceDetail = 3
        MixedItem = 4
        SideItem = 5
        Condiment = 6
        PizzaSection = 7
        PrepModifier = 8
        Allergen = 9
    End Enum

#End Region


#Region "Structures"

    ''' <summary>
    ''' Sequential layout with the Unicode CharSet makes every ByValTStr field an inline UTF-16
    ''' buffer, and Size:=0 leaves the total to the marshaler. Marshal.SizeOf reports that total,
    ''' which Create stores in Size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8, CharSet:=CharSet.Unicode, Size:=0)> _
    <Serializable()> _
    Public Structure ItemEx
        Public Version As Integer
        Public Size As Integer
        Public Type As ItemTypes
        Public ItemNumber As Integer
        Public ParentItemNumber As Integer
        Public ItemId As Integer
        Public Department As Integer
        Public Category As Integer
        Public RoutingCategory As Integer
        Public PriorityValue As Integer
        Public PriorityTime As Integer
        Public PriorityPercent As Integer
        Public RushTime As Integer
        Public RushPercent As Integer
        Public Seat As Integer
        Public Quantity As Integer
        ''' <summary>
        ''' UnitPrice is a 4-byte Single, the same float type the total and tender imports take.
        ''' </summary>
        Public UnitPrice As Single
        ''' <summary>
        ''' The marshaler copies a fixed SizeConst elements inline for these arrays. Create gives
        ''' them exactly that many, so any replacement array must also have 3 ModifierIds and 4
        ''' IdealCookTimes, or the copy into native memory fails.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_MODIFIERS)> Public ModifierIds() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_COOK_TIMES)> Public IdealCookTimes() As Integer
        Public CookTimeModificationPercent As Integer
        Public PlateTime As Integer
        Public VDPRoutingMask As Integer
        Public VideoRoutingMask As Integer
        ''' <summary>
        ''' U1 makes each Boolean a single byte instead of the four-byte default for Boolean fields,
        ''' so the five flags sit in consecutive bytes before the inline strings.
        ''' </summary>
        <MarshalAs(UnmanagedType.U1)> Public Appetizer As Boolean
        <MarshalAs(UnmanagedType.U1)> Public FreeItem As Boolean
        <MarshalAs(UnmanagedType.U1)> Public AlwaysFollowParent As Boolean
        <MarshalAs(UnmanagedType.U1)> Public CutItem As Boolean
        <MarshalAs(UnmanagedType.U1)> Public AddItem As Boolean
        ''' <summary>
        ''' Each description holds up to 50 characters plus a null, which is 51 UTF-16 characters or
        ''' 102 bytes inline.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(ITEMEX_DESCRIPTION_LENGTH + 1))> Public Description As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(ITEMEX_DESCRIPTION_LENGTH + 1))> Public PrinterDescription As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(ITEMEX_DESCRIPTION_LENGTH + 1))> Public AlternateDescription As String
        ''' <summary>
        ''' The modifier descriptions are kept as separate private fields, one per modifier slot, so
        ''' their order here is their order in the native record. Reach them through
        ''' GetModifierDescription and SetModifierDescription.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(ITEMEX_MODIFITER_DESCRIPTION_LENGTH + 1))> Private _modifierDescription0 As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(ITEMEX_MODIFITER_DESCRIPTION_LENGTH + 1))> Private _modifierDescription1 As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(ITEMEX_MODIFITER_DESCRIPTION_LENGTH + 1))> Private _modifierDescription2 As String
        ''' <summary>
        ''' SubstitutionItem comes after all the strings, so its offset depends on every SizeConst
        ''' above and moves if any of them changes.
        ''' </summary>
        <MarshalAs(UnmanagedType.U1)> Public SubstitutionItem As Boolean

        ''' <summary>
        ''' Returns an item with Version set to the current SDK version, Size set to the marshaled
        ''' byte size, both arrays allocated and every string empty rather than Nothing. Type, the
        ''' numbers and the flags stay zero or False for the caller to fill.
        ''' </summary>
        Public Shared Function Create() As ItemEx
            Dim ret As New ItemEx
            ret.Version = QSRPOSI_SDK_VERSION
            ' Marshal.SizeOf measures the unmanaged layout, with the inline string buffers at two
            ' bytes per character, rather than the managed structure, where strings are
            ' references.
            ret.Size = Marshal.SizeOf(GetType(ItemEx))
            ' ReDim takes an upper bound, so MAX_MODIFIERS - 1 = 2 gives indices 0 to 2, which is
            ' three slots and matches SizeConst.
            ReDim ret.ModifierIds(MAX_MODIFIERS - 1)
            ReDim ret.IdealCookTimes(MAX_COOK_TIMES - 1)
            ret.Description = String.Empty
            ret.PrinterDescription = String.Empty
            ret.AlternateDescription = String.Empty
            ret._modifierDescription0 = String.Empty
            ret._modifierDescription1 = String.Empty
            ret._modifierDescription2 = String.Empty
            Return ret
        End Function

        ''' <summary>
        ''' Maps index 0, 1 or 2 to the matching field. Any other index, including negatives or 3,
        ''' falls past the Select and returns Nothing rather than throwing.
        ''' </summary>
        Public Function GetModifierDescription(ByVal index As Integer) As String
            Select Case index
                Case 0
                    Return _modifierDescription0
                Case 1
                    Return _modifierDescription1
                Case 2
                    Return _modifierDescription2
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the same mapping as GetModifierDescription, and an index outside 0 to 2 changes
        ''' nothing and raises no error. Because ItemEx is a structure, calling this on a copy, such
        ''' as one read from a property, leaves the original unchanged.
        ''' </summary>
        Public Sub SetModifierDescription(ByVal index As Integer, ByVal description As String)
            Select Case index
                Case 0
                    _modifierDescription0 = description
                Case 1
                    _modifierDescription1 = description
                Case 2
                    _modifierDescription2 = description
            End Select
        End Sub
    End Structure


    ''' <summary>
    ''' Version, Size, AssetType and AssetId are Private, so callers can set the asset fields only
    ''' through the three-argument Create; TableName stays public.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8, CharSet:=CharSet.Unicode, Size:=0)> _
    <Serializable()> _
    Public Structure TableLocatorInformation
        Private Version As Integer
        Private Size As Integer
        Private AssetType As TableLocatorAssetTypes
        Private AssetId As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(TABLE_NAME_LENGTH + 1))> Public TableName As String

        ''' <summary>
        ''' Starts from the parameterless Create so that Version and Size are stamped, then
        ''' overwrites the asset fields and the name. tableName is stored as given, and the
        ''' marshaler cuts longer text to fit the fixed 31-character buffer.
        ''' </summary>
        Public Shared Function Create(ByVal assetType As TableLocatorAssetTypes, ByVal assetId As Integer, ByVal tableName As String) As TableLocatorInformation
            Dim ret As TableLocatorInformation = Create()
            ret.AssetType = assetType
            ret.AssetId = assetId
            ret.TableName = tableName
            Return ret
        End Function

        ''' <summary>
        ''' The parameterless form leaves AssetType as None and AssetId as 0, since New zeroes them.
        ''' </summary>
        Public Shared Function Create() As TableLocatorInformation
            Dim ret As New TableLocatorInformation
            ret.Version = QSRPOSI_SDK_VERSION
            ret.Size = Marshal.SizeOf(GetType(TableLocatorInformation))
            ret.TableName = String.Empty
            Return ret
        End Function
    End Structure


    ''' <summary>
    ''' Record passed to NewCheckEx and NewCourseEx. Create stamps Version and Size and empties the
    ''' five names, leaving every number zero and Training False.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8, CharSet:=CharSet.Unicode, Size:=0)> _
    <Serializable()> _
    Public Structure CheckEx
        Public Version As Integer
        Public Size As Integer
        Public CheckNumber As Integer
        Public Terminal As Integer
        Public DestinationId As Integer
        Public ServerId As Integer
        Public TentNumber As Integer
        ''' <summary>
        ''' Training is a one-byte flag between Integers. With sequential layout, GuestCount is
        ''' aligned to the next 4-byte boundary, so three padding bytes follow Training in the
        ''' native record.
        ''' </summary>
        <MarshalAs(UnmanagedType.U1)> Public Training As Boolean
        Public GuestCount As Integer
        Public CourseNumber As Integer
        Public PagerId As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(TABLE_NAME_LENGTH + 1))> Public TableName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(SERVER_NAME_LENGTH + 1))> Public ServerName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(CUSTOMER_NAME_LENGTH + 1))> Public CustomerName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(COURSE_NAME_LENGTH + 1))> Public CourseName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(DESTINATION_NAME_LENGTH + 1))> Public DestinationName As String

        Public Shared Function Create() As CheckEx
            Dim ret As New CheckEx
            ret.Version = QSRPOSI_SDK_VERSION
            ret.Size = Marshal.SizeOf(GetType(CheckEx))
            ret.TableName = String.Empty
            ret.ServerName = String.Empty
            ret.CustomerName = String.Empty
            ret.CourseName = String.Empty
            ret.DestinationName = String.Empty
            Return ret
        End Function
    End Structure

    ''' <summary>
    ''' Has no Create. Instances arrive through the Out array of GetActivityLevels and inside
    ''' RuntimeInformation, and Name holds up to 40 characters in a 41-character inline buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8, CharSet:=CharSet.Unicode, Size:=0)> _
    <Serializable()> _
    Public Structure ActivityLevel
        Public Number As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(ACTIVITY_LEVEL_NAME_LENGTH + 1))> Public Name As String
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=8, CharSet:=CharSet.Unicode, Size:=0)> _
    <Serializable()> _
    Public Structure RuntimeInformation
        ''' <summary>
        ''' Active and RunningAsService are plain Bytes, not Booleans, so test them against zero.
        ''' </summary>
        Public Active As Byte
        <MarshalAs(UnmanagedType.U4)> Public ClientMode As ClientModes
        Public RunningAsService As Byte
        ''' <summary>
        ''' Embedded inline, so its Number and 41-character Name sit between ClientMode and HostName
        ''' in the native record.
        ''' </summary>
        Public CurrentActivityLevel As ActivityLevel
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(HOST_NAME_LENGTH + 1))> Public HostName As String
    End Structure

#End Region


#Region "Methods"

    ''' <summary>
    ''' Every import is Cdecl and bound by its exported symbol name through EntryPoint. The Visual
    ''' Basic name may change freely, but the EntryPoint string and the parameter types must stay as
    ''' they are, and the empty bodies never run.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?NewCheckEx@QSRPOSi@@YAJPAU_CheckEx@1@@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function NewCheckEx(ByRef check As CheckEx) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?CancelCheck@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CancelCheck(ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?CancelCourse@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CancelCourse(ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?CancelItem@QSRPOSi@@YAJJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CancelItem(ByVal checkNumber As Integer, ByVal course As Integer, ByVal itemNumber As Integer, ByVal quantityToCancel As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?CloseNetwork@QSRPOSi@@YAJXZ", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CloseNetwork() As Integer
    End Function

    ''' <summary>
    ''' localIPAddress is a ByVal String and the DllImport sets no CharSet, so it is marshaled with
    ''' the default ANSI encoding as a null-terminated byte string. The ports are UShort to cover 0
    ''' to 65535, and unlike the other imports the result is read as a Short.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?InitializeNetwork@QSRPOSi@@YAJPADGG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function InitializeNetwork(ByVal localIPAddress As String, ByVal localPort As UShort, ByVal kdsPort As UShort) As Short
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?MergeCheckItems@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function MergeCheckItems(ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?MergeCourseItems@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function MergeCourseItems(ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    ''' <summary>
    ''' A ByRef structure holding strings is not blittable. The marshaler therefore copies it into
    ''' native memory for the call and back afterwards, so anything the native side writes appears
    ''' in the caller's variable.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?NewCourseEx@QSRPOSi@@YAJPAU_CheckEx@1@@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function NewCourseEx(ByRef check As CheckEx) As Integer
    End Function

    ''' <summary>
    ''' The item is sent ByRef under the given check and course numbers. Build it with ItemEx.Create
    ''' so the arrays have their fixed lengths and Version and Size are filled.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?NewItemEx@QSRPOSi@@YAJJJPAU_ItemEx@1@@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function NewItemEx(ByVal checkNumber As Integer, ByVal course As Integer, ByRef item As ItemEx) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?ModifyItemEx@QSRPOSi@@YAJJJPAU_ItemEx@1@@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ModifyItemEx(ByVal checkNumber As Integer, ByVal course As Integer, ByRef item As ItemEx) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?ParkCheck@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ParkCheck(ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?ParkCourse@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ParkCourse(ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?RecallCheck@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function RecallCheck(ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?RecallCourse@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function RecallCourse(ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    ''' <summary>
    ''' A text argument declared ByRef Byte passes the address of one byte. Passing the first
    ''' element of a byte array pins the array and hands over that element's address, so the array
    ''' must hold the whole encoded name, including any terminator.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCheckDestinationEx@QSRPOSi@@YAJJJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCheckDestinationEx(ByVal checkNumber As Integer, ByVal destinationId As Integer, ByRef destinationName As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCourseDestinationEx@QSRPOSi@@YAJJJJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCourseDestinationEx(ByVal checkNumber As Integer, ByVal course As Integer, ByVal destinationId As Integer, ByRef destinationName As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCourseName@QSRPOSi@@YAJJJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCourseName(ByVal checkNumber As Integer, ByVal course As Integer, ByRef name As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCustomerName@QSRPOSi@@YAJJJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCustomerName(ByVal checkNumber As Integer, ByVal course As Integer, ByRef name As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCheckCustomerName@QSRPOSi@@YAJJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCheckCustomerName(ByVal checkNumber As Integer, ByRef name As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTentNumber@QSRPOSi@@YAJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTentNumber(ByVal checkNumber As Integer, ByVal course As Integer, ByVal tentNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCheckTentNumber@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCheckTentNumber(ByVal checkNumber As Integer, ByVal tentNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCoursePagerId@QSRPOSi@@YAJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCoursePagerId(ByVal checkNumber As Integer, ByVal course As Integer, ByVal pagerId As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCheckPagerId@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCheckPagerId(ByVal checkNumber As Integer, ByVal pagerId As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?ReleaseCheck@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ReleaseCheck(ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?ReleaseCourse@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ReleaseCourse(ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?ReleaseItem@QSRPOSi@@YAJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ReleaseItem(ByVal checkNumber As Integer, ByVal course As Integer, ByVal itemNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetItemDestination@QSRPOSi@@YAJJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetItemDestination(ByVal checkNumber As Integer, ByVal course As Integer, ByVal itemNumber As Integer, ByVal destinationId As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetItemSeatNumber@QSRPOSi@@YAJJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetItemSeatNumber(ByVal checkNumber As Integer, ByVal course As Integer, ByVal itemNumber As Integer, ByVal seat As Integer) As Integer
    End Function

    ''' <summary>
    ''' Table calls take the name first, in the same ByRef Byte form, followed by a check number, a
    ''' course or a guest count.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableCheckPaidEx@QSRPOSi@@YAJPAGJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableCheckPaidEx(ByRef tableName As Byte, ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableCheckPrintedEx@QSRPOSi@@YAJPAGJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableCheckPrintedEx(ByRef tableName As Byte, ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableClearedEx@QSRPOSi@@YAJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableClearedEx(ByRef tableName As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableCourseCompletedEx@QSRPOSi@@YAJPAGJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableCourseCompletedEx(ByRef tableName As Byte, ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableDirtiedEx@QSRPOSi@@YAJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableDirtiedEx(ByRef tableName As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableItemsOrderedEx@QSRPOSi@@YAJPAGJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableItemsOrderedEx(ByRef tableName As Byte, ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableName@QSRPOSi@@YAJJJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableName(ByVal checkNumber As Integer, ByVal course As Integer, ByRef name As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetCheckTableName@QSRPOSi@@YAJJPAG@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetCheckTableName(ByVal checkNumber As Integer, ByRef name As Byte) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetTableOpenedEx@QSRPOSi@@YAJPAGJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetTableOpenedEx(ByRef tableName As Byte, ByVal guestCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' Amounts are 4-byte Single values, so a price such as 0.10 is only approximated in binary.
    ''' Nothing here computes subtotals, tax or totals; the caller supplies them.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?StoreCheck@QSRPOSi@@YAJJMM@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function StoreCheck(ByVal checkNumber As Integer, ByVal subTotal As Single, ByVal tax As Single) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?StoreCourse@QSRPOSi@@YAJJJMM@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function StoreCourse(ByVal checkNumber As Integer, ByVal course As Integer, ByVal subTotal As Single, ByVal tax As Single) As Integer
    End Function

    ''' <summary>
    ''' The caller supplies the subtotal, tax, total, tender and change in that order. Because all
    ''' five are Single, swapping two of them still compiles.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?TenderCheck@QSRPOSi@@YAJJMMMMM@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function TenderCheck(ByVal checkNumber As Integer, ByVal subTotal As Single, ByVal tax As Single, ByVal total As Single, ByVal tender As Single, ByVal change As Single) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?TenderCourse@QSRPOSi@@YAJJJMMMMM@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function TenderCourse(ByVal checkNumber As Integer, ByVal course As Integer, ByVal subTotal As Single, ByVal tax As Single, ByVal total As Single, ByVal tender As Single, ByVal change As Single) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?TotalCheck@QSRPOSi@@YAJJMMM@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function TotalCheck(ByVal checkNumber As Integer, ByVal subTotal As Single, ByVal tax As Single, ByVal total As Single) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?TotalCourse@QSRPOSi@@YAJJJMMM@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function TotalCourse(ByVal checkNumber As Integer, ByVal course As Integer, ByVal subTotal As Single, ByVal tax As Single, ByVal total As Single) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetItemNewTime@QSRPOSi@@YAJJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetItemNewTime(ByVal checkNumber As Integer, ByVal course As Integer, ByVal itemNumber As Integer, ByVal newTime As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?SetItemNewTimePercent@QSRPOSi@@YAJJJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetItemNewTimePercent(ByVal checkNumber As Integer, ByVal course As Integer, ByVal itemNumber As Integer, ByVal newTimePercent As Integer) As Integer
    End Function

    ''' <summary>
    ''' The array is ByVal with Out. Because ActivityLevel holds a string and is not blittable, the
    ''' marshaler allocates a native array as long as the managed one and copies each element back
    ''' after the call. The count travels In and Out by reference, so set it before the call and
    ''' read it afterwards.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?GetActivityLevels@QSRPOSi@@YAJQAU_ActivityLevel@1@AAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function GetActivityLevels(<Out()> ByVal activityLevels() As ActivityLevel, <[In](), Out()> ByRef numberOfActivityLevels As Integer, ByVal timeout As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?ChangeActivityLevel@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function ChangeActivityLevel(ByVal activityLevel As Integer, ByVal timeout As Integer) As Integer
    End Function

    ''' <summary>
    ''' Passed In and Out by reference: the caller's contents are sent, and the native result
    ''' overwrites the variable after the call.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?GetRuntimeInformation@QSRPOSi@@YAJAAU_RuntimeInformation@1@J@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function GetRuntimeInformation(<[In](), Out()> ByRef runtimeInformation As RuntimeInformation, ByVal timeout As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?PerformEndOfDay@QSRPOSi@@YAJXZ", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function PerformEndOfDay() As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?RemoveCheck@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function RemoveCheck(ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?RemoveCourse@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function RemoveCourse(ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    ''' <summary>
    ''' Takes only a timeout, for which QSRPOSI_DEFAULT_TIMEOUT can be passed.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?PingServer@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function PingServer(ByVal timeout As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?BumpCheck@QSRPOSi@@YAJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function BumpCheck(ByVal checkNumber As Integer) As Integer
    End Function

    <DllImport("QSRPOSi.dll", EntryPoint:="?BumpCourse@QSRPOSi@@YAJJJ@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function BumpCourse(ByVal checkNumber As Integer, ByVal course As Integer) As Integer
    End Function

    ''' <summary>
    ''' Build eventInfo with TableLocatorInformation.Create(assetType, assetId, tableName), the only
    ''' way to set its private asset fields. It is passed ByRef and copied back like the other
    ''' records.
    ''' </summary>
    <DllImport("QSRPOSi.dll", EntryPoint:="?TableLocatorEvent@QSRPOSi@@YAJPAU_TableLocatorInformation@1@@Z", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function TableLocatorEvent(ByRef eventInfo As TableLocatorInformation) As Integer
    End Function

#End Region

End Class
