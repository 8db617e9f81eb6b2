''' <summary>
''' Holds one order ticket decoded from positional string arrays. AddHeader reads the header fields
''' by their index in the array, and AddDetail turns each detail array into a nested cKVTicketDet
''' that it appends to Lines. Read-only properties expose the decoded values. String properties turn
''' Nothing into String.Empty, so callers never need a null check. Derived values are computed when
''' read: TableName picks a label from the web order fields or the track type, and Training folds
''' two sale types together. Nothing is decoded until AddHeader or AddDetail is called, so until
''' then every field keeps its default.
''' </summary>
Public Class cKVTicket



   ''' <summary>
   ''' Comes from header index 11 through an implicit numeric conversion. TableName uses it to
   ''' decide how to show m_lTransOffset.
   ''' </summary>
   Public Enum eTrackType
      eNone = 0
      eClerk = 1
      eTable = 2
      eTab = 3

   End Enum

   ''' <summary>
   ''' Comes from header index 56. Any value other than eNone makes TableName prefer the web order
   ''' numbers over the track type.
   ''' </summary>
   Public Enum eNumWebOrderType
      eNone = 0
      eDelivery = 1
      eCollection = 2
      eInStoreAtTable = 3
      eKiosk = 4

   End Enum

   ''' <summary>
   ''' Comes from header index 27. Like the other enums here, the integer from the header is stored
   ''' as it is, and VB does not check that it matches a declared member.
   ''' </summary>
   Public Enum ePacketSource
      eUnknown = 0   'Defaults to eNone for compatibility with previous versions
      ePOS = 1
      eKV = 2

   End Enum

   ''' <summary>
   ''' Training returns True for both eTraining and eEngineer, so only eNormal counts as a real
   ''' sale.
   ''' </summary>
   Public Enum eSalesType
      eNormal = 0
      eTraining = 1
      eEngineer = 2
   End Enum

   ''' <summary>
   ''' Comes from header index 74 through the OrderStatus property. Its time is kept separately in
   ''' the six OrderStatusTime fields.
   ''' </summary>
   Public Enum eOrderStatus
      eNone = 0
      eInPreparation = 1
      eReadyToCollect = 2
      eCollected = 3

   End Enum

   ''' <summary>
   ''' These fields are written only by AddHeader, each from one fixed index of the header array. An
   ''' index that is missing, empty of meaning or fails to convert leaves the field at its default.
   ''' </summary>
   Private m_iFromEcr As Integer
   Private m_lKVDocID As Long
   Private m_lFlags1 As Long
   Private m_iFromClerk As Integer
   Private m_bRefund As Boolean
   Private m_lOrderNo As Long
   Private m_lBillNo As Long
   Private m_szTrackName As String
   ''' <summary>
   ''' Comes from header index 10. TableName shows it as the number, or the Tab:-prefixed number,
   ''' when there is no web order label.
   ''' </summary>
   Private m_lTransOffset As Long
   Private m_eTransType As eTrackType
   Private m_eSaleType As eSalesType
   Private m_lLocationNo As Long
   ''' <summary>
   ''' The date objects are created along with the ticket so that AddHeader can set the day, month,
   ''' year and time parts one header index at a time without checking for Nothing.
   ''' </summary>
   Private m_objTicketArivalTime As New cDateClass
   Private m_szPosLinkVersion As String
   Private m_objCompleteDate As New cDateClass
   Private m_ePacketSource As ePacketSource
   Private m_iCovers As Integer
   Private m_iSeatingArea As Integer
   Private m_dTotalOrderCookMins As Double
   Private m_objCookingStartDate As New cDateClass
   Private m_objWebOrderTimeFrom As New cDateClass
   Private m_objWebOrderTimeTo As New cDateClass
   Private m_objBusDate As New cDateClass
   Private m_iPagerNo As Integer
   Private m_iTrackNumber As Integer
   Private m_eWebOrderType As eNumWebOrderType
   Private m_lWebOrderNo As Long
   Private m_szClerkName As String
   Private m_szQSRCourseName As String
   Private m_szTableDescription As String    'string displayed for table if available
   Private m_szWebOrderDisplayNo As String
   Private m_szMobileNo As String
   Private m_bRealTime As Boolean
   Private m_eOrderStatus As eOrderStatus
   ''' <summary>
   ''' The order status time is kept as six separate integers rather than one date. Each starts at
   ''' zero and stays zero if the header has no value at indices 75 to 80.
   ''' </summary>
   Private m_iOrderStatusTime_Day As Integer = 0
   Private m_iOrderStatusTime_Month As Integer = 0
   Private m_iOrderStatusTime_Year As Integer = 0
   Private m_iOrderStatusTime_Hour As Integer = 0
   Private m_iOrderStatusTime_Min As Integer = 0
   Private m_iOrderStatusTime_Second As Integer = 0
   Private m_szPagerOrderGUID As String
   Private m_szDeliveryLocation As String
   Private m_bIsWastage As Boolean
   Private m_bDontMerge As Boolean
   Private m_bPriorityOrder As Boolean


   Private m_szWebOrderName As String
   Private m_szWebOrderPhone As String
   Private m_szSeatingAreaDescription As String
   Private m_lRCount As Long
   Private m_iQSRCheckNo As Integer
   Private m_bNewQSRCheck As Boolean
   Private m_iCourseNumber As Integer
   Private m_dSubTotal As Double
   Private m_dTaxTotal As Double
   Private m_dTotal As Double

   ''' <summary>
   ''' Holds one cKVTicketDet for each AddDetail call, in the order of the calls.
   ''' </summary>
   Private m_arrDetails As New ArrayList


   Public ReadOnly Property PriorityOrder As Boolean
      Get
         Return m_bPriorityOrder
      End Get
   End Property


   Public ReadOnly Property SubTotal As Double
      Get
         Return m_dSubTotal
      End Get
   End Property

   Public ReadOnly Property TaxTotal As Double
      Get
         Return m_dTaxTotal
      End Get
   End Property

   Public ReadOnly Property Total As Double
      Get
         Return m_dTotal
      End Get
   End Property


   ''' <summary>
   ''' Returns the list object itself, so callers see the lines that AddDetail adds later, and any
   ''' change they make to the list changes this ticket.
   ''' </summary>
   Public ReadOnly Property Lines As ArrayList
      Get
         Return m_arrDetails
      End Get
   End Property

   Public ReadOnly Property EcrNo As Integer
      Get
         Return m_iFromEcr
      End Get
   End Property

   Public ReadOnly Property ClerkID As Integer
      Get
         Return m_iFromClerk
      End Get
   End Property


   Public ReadOnly Property TrackNumber As Integer
      Get
         Return m_iTrackNumber
      End Get
   End Property

   Public ReadOnly Property QSRCheckNo As Integer
      Get
         Return m_iQSRCheckNo
      End Get
   End Property

   Public ReadOnly Property Covers As Integer
      Get
         Return m_iCovers
      End Get
   End Property

   Public ReadOnly Property CourseNumber As Integer
      Get
         Return m_iCourseNumber
      End Get
   End Property


   ''' <summary>
   ''' If index 9 was never decoded, this returns String.Empty rather than Nothing. The other string
   ''' properties below follow the same rule.
   ''' </summary>
   Public ReadOnly Property TrackName As String
      Get
         If (m_szTrackName IsNot Nothing) Then
            Return m_szTrackName
         Else
            Return String.Empty
         End If
      End Get
   End Property

   Public ReadOnly Property ClerkName As String
      Get
         If (m_szClerkName IsNot Nothing) Then
            Return m_szClerkName
         Else
            Return String.Empty
         End If
      End Get
   End Property

   Public ReadOnly Property QSRCourseName As String
      Get
         If (m_szQSRCourseName IsNot Nothing) Then
            Return m_szQSRCourseName
         Else
            Return String.Empty
         End If
      End Get
   End Property

   Public ReadOnly Property SeatingArea As Integer
      Get
         Return m_iSeatingArea
      End Get
   End Property

   Public ReadOnly Property SeatingAreaDescription As String
      Get
         If (m_szSeatingAreaDescription IsNot Nothing) Then
            Return m_szSeatingAreaDescription
         Else
            Return String.Empty
         End If
      End Get
   End Property

   'We dont have a table name.. we just send the track/table number. the table description is an optional extra
   Public ReadOnly Property TableName As String
      Get
         ' The label is chosen in priority order. A web order display number comes first, then a
         ' positive web order number, and otherwise the track type and offset.
         Dim szRetVal As String

         ' Both web branches need the web order type to be something other than eNone. For
         ' example, type eDelivery with display number "A12" gives "Web:A12". The same order with
         ' no display number but WebOrderNo 57 gives "Web:57".
         If (m_eWebOrderType <> eNumWebOrderType.eNone) AndAlso (WebOrderDisplayNo.Length > 0) Then
            szRetVal = "Web:" & WebOrderDisplayNo
         ElseIf (m_eWebOrderType <> eNumWebOrderType.eNone) AndAlso (WebOrderNo > 0) Then
            szRetVal = "Web:" & WebOrderNo  'We shouldnt really end up here... webordernumber should be 
         Else
            ' With no web label, the text comes from the track type. For offset 12, eTable gives
            ' "12", eTab gives "Tab:12" and eClerk gives an empty string. An eNone type or an
            ' unknown value falls to Case Else and also gives "12".
            Select Case (m_eTransType)
               Case eTrackType.eClerk
                  szRetVal = String.Empty
               Case eTrackType.eTable
                  ' The Long offset is turned into text by an implicit VB conversion, so the plain
                  ' number is returned.
                  szRetVal = m_lTransOffset
               Case eTrackType.eTab
                  szRetVal = "Tab:" & m_lTransOffset
               Case Else
                  szRetVal = m_lTransOffset

            End Select
         End If

         Return szRetVal
      End Get
   End Property

   Public ReadOnly Property PagerID As Integer
      Get
         Return m_iPagerNo
      End Get

   End Property

   Public ReadOnly Property Training () As Boolean
      Get
         Dim bRetVal As Boolean

         ' eTraining and eEngineer both count as training. eNormal and any other stored value
         ' return False.
         Select Case (m_eSaleType)
            Case eSalesType.eTraining, eSalesType.eEngineer
               bRetVal = True
            Case Else
               bRetVal = False

         End Select

         Return bRetVal

      End Get
   End Property

   Public ReadOnly Property NewQSRCheck As Boolean
      Get
         Return m_bNewQSRCheck
      End Get
   End Property

   ''' <summary>
   ''' The setter stores the value as given, including Nothing. The getter maps Nothing to
   ''' String.Empty. AddHeader index 70 goes through this setter.
   ''' </summary>
   Public Property TableDescription() As String
      Get
         If (m_szTableDescription Is Nothing) Then
            Return String.Empty
         Else
            Return m_szTableDescription
         End If
      End Get
      Set(ByVal Value As String)
         m_szTableDescription = Value
      End Set
   End Property

   ''' <summary>
   ''' TableName tests this value's Length. That works because the getter never returns Nothing, so
   ''' an unset display number reads as length 0 and TableName moves on to WebOrderNo.
   ''' </summary>
   Public Property WebOrderDisplayNo() As String
      Get
         If (m_szWebOrderDisplayNo Is Nothing) Then
            Return String.Empty
         Else
            Return m_szWebOrderDisplayNo
         End If
      End Get
      Set(ByVal Value As String)
         m_szWebOrderDisplayNo = Value
      End Set
   End Property

   Public Property MobileNo() As String
      Get
         If (m_szMobileNo Is Nothing) Then
            Return String.Empty
         Else
            Return m_szMobileNo
         End If
      End Get
      Set(ByVal Value As String)
         m_szMobileNo = Value
      End Set
   End Property


   Public Property RealTime() As Boolean
      Get
         Return m_bRealTime
      End Get
      Set(ByVal Value As Boolean)
         m_bRealTime = Value
      End Set
   End Property


   Public Property OrderStatus() As eOrderStatus
      Get
         Return m_eOrderStatus
      End Get
      Set(ByVal Value As eOrderStatus)
         m_eOrderStatus = Value
      End Set
   End Property

   ''' <summary>
   ''' The time part properties store any integer with no range check. Checking that the values make
   ''' a valid date is left to whoever reads them.
   ''' </summary>
   Public Property OrderStatusTime_Day() As Integer
      Get
         Return m_iOrderStatusTime_Day
      End Get
      Set(ByVal Value As Integer)
         m_iOrderStatusTime_Day = Value
      End Set
   End Property

   Public Property OrderStatusTime_Month() As Integer
      Get
         Return m_iOrderStatusTime_Month
      End Get
      Set(ByVal Value As Integer)
         m_iOrderStatusTime_Month = Value
      End Set
   End Property

   Public Property OrderStatusTime_Year() As Integer
      Get
         Return m_iOrderStatusTime_Year
      End Get
      Set(ByVal Value As Integer)
         m_iOrderStatusTime_Year = Value
      End Set
   End Property

   Public Property OrderStatusTime_Hour() As Integer
      Get
         Return m_iOrderStatusTime_Hour
      End Get
      Set(ByVal Value As Integer)
         m_iOrderStatusTime_Hour = Value
      End Set
   End Property

   Public Property OrderStatusTime_Min() As Integer
      Get
         Return m_iOrderStatusTime_Min
      End Get
      Set(ByVal Value As Integer)
         m_iOrderStatusTime_Min = Value
      End Set
   End Property

   Public Property OrderStatusTime_Second() As Integer
      Get
         Return m_iOrderStatusTime_Second
      End Get
      Set(ByVal Value As Integer)
         m_iOrderStatusTime_Second = Value
      End Set
   End Property

   Public Property PagerOrderGUID() As String
      Get
         If (m_szPagerOrderGUID Is Nothing) Then
            Return String.Empty
         Else
            Return m_szPagerOrderGUID
         End If
      End Get
      Set(ByVal Value As String)
         m_szPagerOrderGUID = Value
      End Set
   End Property

   Public Property IsWastage() As Boolean
      Get
         Return m_bIsWastage
      End Get
      Set(ByVal Value As Boolean)
         m_bIsWastage = Value
      End Set
   End Property

   Public Property DeliveryLocation() As String
      Get
         If (m_szDeliveryLocation Is Nothing) Then
            Return String.Empty
         Else
            Return m_szDeliveryLocation
         End If
      End Get
      Set(ByVal Value As String)
         m_szDeliveryLocation = Value
      End Set
   End Property

   Public Property DontMerge() As Boolean
      Get
         Return m_bDontMerge
      End Get
      Set(ByVal value As Boolean)
         m_bDontMerge = value
      End Set
   End Property

   ''' <summary>
   ''' TableName uses this only when the web order type is set and the display number is empty, and
   ''' only if the value is greater than zero.
   ''' </summary>
   Public Property WebOrderNo() As Long
      Get
         Return m_lWebOrderNo
      End Get
      Set(ByVal Value As Long)
         m_lWebOrderNo = Value
      End Set
   End Property


   ''' <summary>
   ''' Decodes the header array by position. Each index, from 1 to 84, maps to one field, and the
   ''' code does not rely on the order in which the indices are read. The array can be shorter than
   ''' 85 entries, in which case the later fields keep their defaults. Entries past 84 are read but
   ''' ignored. Calling this a second time overwrites only the fields the new array supplies.
   ''' </summary>
   Public Sub AddHeader(ByVal arrBits() As String)
      Dim iItem As Integer


      ' Every index is visited, including the ones that store nothing, so the Select below is the
      ' only place where a position is given its meaning.
      For iItem = 0 To (arrBits.Length - 1)
         ' Each field has its own Try. A value that cannot be converted, such as text where a
         ' number is expected, is caught here. That one field keeps its previous value and the
         ' loop moves on to the next index.
         Try
            ' An entry that is exactly the single character ChrW(2) is skipped. The matching field
            ' keeps whatever value it already had.
            If arrBits(iItem) <> ChrW(2) Then
               Select Case iItem
                  ' Indices 0 and 2 are received but deliberately not stored.
                  Case 0
                  Case 1
                     ' Indices 1 to 39 mostly use implicit VB conversions from String. If a value
                     ' does not parse, the exception is thrown and swallowed by the Catch below.
                     m_lKVDocID = arrBits(iItem)

                  Case 2  'why only send text ?
                  Case 3
                     m_iFromEcr = arrBits(iItem)
                  Case 4
                     m_lFlags1 = arrBits(iItem)
                  Case 5
                     m_iFromClerk = cUtilities.StringToInt(arrBits(iItem))
                  Case 6
                     m_bRefund = cUtilities.StringToBoolean(arrBits(iItem))
                  Case 7
                     m_lOrderNo = arrBits(iItem)
                  Case 8
                     m_lBillNo = arrBits(iItem)
                  Case 9
                     m_szTrackName = arrBits(iItem)
                  Case 10
                     m_lTransOffset = arrBits(iItem)
                  Case 11
                     ' The integer text is converted straight into the eTrackType enum. TableName
                     ' treats any value outside the declared members through Case Else.
                     m_eTransType = arrBits(iItem)
                  Case 12
                     m_eSaleType = arrBits(iItem)
                  Case 13
                     m_lLocationNo = arrBits(iItem)
                  Case 14
                     ' The arrival time is built one part at a time from indices 14 to 19. The
                     ' completion date uses 21 to 26 and the cooking start uses 31 to 36, each in
                     ' the order day, month, year, hour, minute, second.
                     m_objTicketArivalTime.Day = arrBits(iItem)
                  Case 15
                     m_objTicketArivalTime.Month = arrBits(iItem)
                  Case 16
                     m_objTicketArivalTime.Year = arrBits(iItem)
                  Case 17
                     m_objTicketArivalTime.Hour = arrBits(iItem)
                  Case 18
                     m_objTicketArivalTime.Minute = arrBits(iItem)
                  Case 19
                     m_objTicketArivalTime.Second = arrBits(iItem)
                  Case 20
                     m_szPosLinkVersion = arrBits(iItem)
                  Case 21
                     m_objCompleteDate.Day = arrBits(iItem)
                  Case 22
                     m_objCompleteDate.Month = arrBits(iItem)
                  Case 23
                     m_objCompleteDate.Year = arrBits(iItem)
                  Case 24
                     m_objCompleteDate.Hour = arrBits(iItem)
                  Case 25
                     m_objCompleteDate.Minute = arrBits(iItem)
                  Case 26
                     m_objCompleteDate.Second = arrBits(iItem)
                  Case 27
                     m_ePacketSource = arrBits(iItem)
                  Case 28
                     m_iCovers = arrBits(iItem)
                  Case 29
                     m_iSeatingArea = arrBits(iItem)
                  Case 30
                     m_dTotalOrderCookMins = arrBits(iItem)
                  Case 31
                     m_objCookingStartDate.Day = arrBits(iItem)
                  Case 32
                     m_objCookingStartDate.Month = arrBits(iItem)
                  Case 33
                     m_objCookingStartDate.Year = arrBits(iItem)
                  Case 34
                     m_objCookingStartDate.Hour = arrBits(iItem)
                  Case 35
                     m_objCookingStartDate.Minute = arrBits(iItem)
                  Case 36
                     m_objCookingStartDate.Second = arrBits(iItem)
                  Case 37
                     m_szSeatingAreaDescription = arrBits(iItem)
                  Case 38
                     m_szClerkName = arrBits(iItem)
                  Case 39
                     ' This Boolean is converted implicitly from String. Indices 6, 64, 73, 82 and
                     ' 84 use cUtilities.StringToBoolean instead, so the text each of them accepts
                     ' may differ.
                     m_bPriorityOrder = arrBits(iItem)
                  Case 40
                  'nothing we dont support modifiers here
                  Case 41
                     ' This is written through the WebOrderNo property rather than the field.
                     ' Because the setter only stores the value, the result is the same.
                     WebOrderNo = arrBits(iItem)
                  Case 42
                     m_szWebOrderName = arrBits(iItem)
                  Case 43
                     m_szWebOrderPhone = arrBits(iItem)
                  Case 44
                     ' From index 44 on, most numeric fields go through the cUtilities conversion
                     ' helpers. The web order window runs from 44 to 55 and is split into two
                     ' dates of six parts each.
                     m_objWebOrderTimeFrom.Day = cUtilities.StringToInt(arrBits(iItem))
                  Case 45
                     m_objWebOrderTimeFrom.Month = cUtilities.StringToInt(arrBits(iItem))
                  Case 46
                     m_objWebOrderTimeFrom.Year = cUtilities.StringToInt(arrBits(iItem))
                  Case 47
                     m_objWebOrderTimeFrom.Hour = cUtilities.StringToInt(arrBits(iItem))
                  Case 48
                     m_objWebOrderTimeFrom.Minute = cUtilities.StringToInt(arrBits(iItem))
                  Case 49
                     m_objWebOrderTimeFrom.Second = cUtilities.StringToInt(arrBits(iItem))
                  Case 50
                     m_objWebOrderTimeTo.Day = cUtilities.StringToInt(arrBits(iItem))
                  Case 51
                     m_objWebOrderTimeTo.Month = cUtilities.StringToInt(arrBits(iItem))
                  Case 52
                     m_objWebOrderTimeTo.Year = cUtilities.StringToInt(arrBits(iItem))
                  Case 53
                     m_objWebOrderTimeTo.Hour = cUtilities.StringToInt(arrBits(iItem))
                  Case 54
                     m_objWebOrderTimeTo.Minute = cUtilities.StringToInt(arrBits(iItem))
                  Case 55
                     m_objWebOrderTimeTo.Second = cUtilities.StringToInt(arrBits(iItem))
                  Case 56
                     ' The integer is stored as the web order type. Any nonzero value turns on the
                     ' web-label branches of TableName.
                     m_eWebOrderType = cUtilities.StringToInt(arrBits(iItem))
                  Case 57
                     ' Only the day, month and year of the business date are sent. Its time parts
                     ' are left at the defaults of cDateClass.
                     m_objBusDate.Day = cUtilities.StringToInt(arrBits(iItem))
                  Case 58
                     m_objBusDate.Month = cUtilities.StringToInt(arrBits(iItem))
                  Case 59
                     m_objBusDate.Year = cUtilities.StringToInt(arrBits(iItem))
                  Case 60
                     m_iTrackNumber = cUtilities.StringToInt(arrBits(iItem))
                  Case 61
                     m_iPagerNo = cUtilities.StringToInt(arrBits(iItem))
                  Case 62
                     m_lRCount = cUtilities.StringToLong(arrBits(iItem))
                  Case 63
                     m_iQSRCheckNo = cUtilities.StringToInt(arrBits(iItem))
                  Case 64
                     m_bNewQSRCheck = cUtilities.StringToBoolean(arrBits(iItem))
                  Case 65
                     m_iCourseNumber = cUtilities.StringToInt(arrBits(iItem))
                  Case 66
                     m_dSubTotal = cUtilities.StringToDouble(arrBits(iItem))
                  Case 67
                     m_dTaxTotal = cUtilities.StringToDouble(arrBits(iItem))
                  Case 68
                     m_dTotal = cUtilities.StringToDouble(arrBits(iItem))
                  Case 69
                     m_szQSRCourseName = arrBits(iItem)
                  Case 70
                     ' Indices 70 to 84 are assigned through the public properties. Their setters
                     ' store the value without changing it.
                     TableDescription = arrBits(iItem)
                  Case 71
                     WebOrderDisplayNo = arrBits(iItem)
                  Case 72
                     MobileNo = arrBits(iItem)
                  Case 73
                     RealTime = cUtilities.StringToBoolean(arrBits(iItem))
                  Case 74
                     OrderStatus = cUtilities.StringToInt(arrBits(iItem))
                  Case 75
                     OrderStatusTime_Day = cUtilities.StringToInt(arrBits(iItem))
                  Case 76
                     OrderStatusTime_Month = cUtilities.StringToInt(arrBits(iItem))
                  Case 77
                     OrderStatusTime_Year = cUtilities.StringToInt(arrBits(iItem))
                  Case 78
                     OrderStatusTime_Hour = cUtilities.StringToInt(arrBits(iItem))
                  Case 79
                     OrderStatusTime_Min = cUtilities.StringToInt(arrBits(iItem))
                  Case 80
                     OrderStatusTime_Second = cUtilities.StringToInt(arrBits(iItem))
                  Case 81
                     PagerOrderGUID = arrBits(iItem)
                  Case 82
                     IsWastage = cUtilities.StringToBoolean(arrBits(iItem))
                  Case 83
                     DeliveryLocation = arrBits(iItem)
                  Case 84
                     DontMerge = cUtilities.StringToBoolean(arrBits(iItem))
                  ' Indices above 84 land here. Nothing is stored, whether the entry is blank or
                  ' not.
                  Case Else
                     If arrBits(iItem) = "" Then
                        'we add this scenario because some shop lines sent across have blankspaces where the amount column is..
                     End If
               End Select
            End If
         Catch exp As Exception
         End Try

      Next


   End Sub

   ''' <summary>
   ''' Builds one line object, has it decode itself, and appends it to Lines. A line is appended
   ''' even when DecodePacket reads nothing from it, for example when the array is Nothing or empty,
   ''' in which case every field keeps its default.
   ''' </summary>
   Public Sub AddDetail(ByVal arrBits() As String)
      Dim objLine As New cKVTicketDet

      objLine.DecodePacket(arrBits)
      m_arrDetails.Add(objLine)

   End Sub

   ''' <summary>
   ''' Holds one detail line of the ticket, decoded by position from its own string array. Its
   ''' fields are private, and the read-only properties expose the subset that callers use.
   ''' </summary>
   Public Class cKVTicketDet

      ''' <summary>
      ''' These members have no explicit values, so they number 0 to 6 in the order declared. Detail
      ''' index 4 is read against that order: for example, 4 decodes as eHeading and 6 as
      ''' eCourseItem.
      ''' </summary>
      Public Enum eNumKV2LineType
         eJournalLine
         eLine
         eBlankLine
         eSmallBlankLine
         eHeading
         eFooter
         eCourseItem
      End Enum

      ''' <summary>
      ''' Comes from detail index 39 through StringToInt. Like the other enums here, a number
      ''' outside 0 to 9 is stored as it is.
      ''' </summary>
      Public Enum eNumItemTypes
         eNone = 0
         eFoodItem = 1
         eComboItem = 2
         ePieceDetail = 3
         eMixedItem = 4
         eSideItem = 5
         eCondiment = 6   'sold item detail
         ePizzaSection = 7
         ePrepModifier = 8
         eAllergen = 9
      End Enum

      'So sent in packet/we add to it for particular printing purposes (some were used to add extra items in PA40
      Private m_lLineNum As Long 'UniqueID
      Private m_bErrorCorrected As Boolean 'Has this line been erro corrected
      Private m_lTextColour As Long  'Text Colour for this line (Item colour can be defined in VCM 2.63
      Private m_lKVDocID As Long   'KV document ID/UID for this ticket
      Private m_eLineType As eNumKV2LineType 'Heading, Footer, Blank Line etc
      Private m_iQtySubPos As Integer  'For "5 x @" lines.. the qty sub pos if defined at the client
      Private m_eStatusOn As Integer
      Private m_objStatusStartTime As New cDateClass
      Private m_objDateTimeSold As New cDateClass
      Private m_lFlags1 As Integer
      Private m_lOffset As Long
      Private m_lLinkedLineNo As Long       ' For modifiers applied to an item as it is sold
      Private m_eCourseStatus As Integer
      Private m_lPriceLevel As Long
      Private m_lPrintGroup As Long
      Private m_lModifierNo As Long
      Private m_szDesc As String
      Private m_dItemPrice As Double
      Private m_dCookingTimeMins As Double
      Private m_dWeight As Double
      Private m_dValue As Double
      Private m_iQty As Integer
      Private m_iSeatNo As Integer
      Private m_iLineSeq As Integer
      Private m_iQtyPos As Integer
      Private m_iLineSeqNo As Integer
      Private m_lKPCatLinkedLineNo As Long   'Keeps modifiers in sequence alongside linked items
      Private m_bCourseAway As Boolean
      Private m_szPluModGUID As String
      Private m_szLinkedPluModGUID As String
      Private m_iKvSendSequence As Integer
      Private m_lSalesGroup As Long
      Private m_lMajorGroup As Long
      Private m_iQSRItemNumber As Integer
      Private m_iQSRParentItemNumber As Integer
      Private m_iQsrCheckNo As Integer
      Private m_iQsrCourseNo As Integer
      Private m_eQsrItemType As eNumItemTypes
      Private m_bSoldAsCondiment As Boolean


      ''' <summary>
      ''' Comes from detail index 41.
      ''' </summary>
      Public ReadOnly Property SoldAsCondiment() As Boolean
         Get
            Return m_bSoldAsCondiment
         End Get
      End Property


      ''' <summary>
      ''' Comes from detail index 40. It is separate from UnitPrice, which returns the value from
      ''' index 14.
      ''' </summary>
      Public ReadOnly Property ItemPrice() As Double
         Get
            Return m_dItemPrice
         End Get
      End Property

      Public ReadOnly Property QsrItemType() As eNumItemTypes
         Get
            Return m_eQsrItemType
         End Get
      End Property

      ''' <summary>
      ''' Comes from detail index 10.
      ''' </summary>
      Public ReadOnly Property Corrected() As Boolean
         Get
            Return m_bErrorCorrected
         End Get
      End Property

      Public ReadOnly Property LineType() As eNumKV2LineType
         Get
            Return m_eLineType
         End Get
      End Property


      Public ReadOnly Property PrintGroup() As Long
         Get
            Return m_lPrintGroup
         End Get
      End Property


      Public ReadOnly Property QsrItemNumber() As Integer
         Get
            Return m_iQSRItemNumber
         End Get
      End Property

      Public ReadOnly Property QsrParentItemNumber() As Integer
         Get
            Return m_iQSRParentItemNumber
         End Get
      End Property

      Public ReadOnly Property QsrCheckNo() As Integer
         Get
            Return m_iQsrCheckNo
         End Get
      End Property

      Public ReadOnly Property QsrCourseNo() As Integer
         Get
            Return m_iQsrCourseNo
         End Get
      End Property


      Public ReadOnly Property SalesGroup() As Long
         Get
            Return m_lSalesGroup
         End Get
      End Property

      Public ReadOnly Property MajorGroup() As Long
         Get
            Return m_lMajorGroup
         End Get
      End Property

      ''' <summary>
      ''' Comes from detail index 5.
      ''' </summary>
      Public ReadOnly Property Offset() As Long
         Get
            Return m_lOffset
         End Get
      End Property


      Public ReadOnly Property SeatNo() As Integer
         Get
            Return m_iSeatNo
         End Get
      End Property

      ''' <summary>
      ''' Both index 12 and index 25 write this quantity. When both are present, index 25 is decoded
      ''' later, so it wins.
      ''' </summary>
      Public ReadOnly Property Qty() As Integer
         Get
            Return m_iQty
         End Get
      End Property

      ''' <summary>
      ''' Returns m_dValue from detail index 14, not m_dItemPrice.
      ''' </summary>
      Public ReadOnly Property UnitPrice() As Double
         Get
            Return m_dValue
         End Get
      End Property

      Public ReadOnly Property Description() As String
         Get
            If (m_szDesc Is Nothing) Then
               Return String.Empty
            Else
               Return m_szDesc
            End If
         End Get
      End Property

      ''' <summary>
      ''' Turns the cooking time from fractional minutes into whole seconds. For example, 2.5
      ''' minutes gives 150. CInt rounds half to even, so 0.0125 minutes, which is 0.75 seconds,
      ''' becomes 1. A zero time skips the multiplication and returns 0.
      ''' </summary>
      Public ReadOnly Property CookingTime() As Integer
         Get
            Dim iRetVal As Integer = 0

            If (m_dCookingTimeMins <> 0) Then
               iRetVal = CInt(m_dCookingTimeMins * 60)
            End If

            Return iRetVal
         End Get

      End Property

      ''' <summary>
      ''' Decodes a detail array by position, from index 1 to 41. It may be called again on the same
      ''' line, and then only the non-empty entries overwrite earlier values.
      ''' </summary>
      Public Sub DecodePacket(ByVal arrBits() As String)
         Dim szValue As String
         Dim iItem As Integer


         ' A Nothing or empty array leaves every field at its default, without an error.
         If ((Not arrBits Is Nothing) AndAlso (arrBits.Length > 0)) Then


            For iItem = 0 To (arrBits.Length - 1)
               szValue = arrBits(iItem)
               ' Entries that are Nothing or empty are skipped, so a blank column never resets a
               ' value that was decoded earlier.
               If ((Not szValue Is Nothing) AndAlso (szValue.Length > 0)) Then
                  ' The Try covers a single index. If a conversion fails, only that field is left
                  ' unchanged and decoding continues with the next entry.
                  Try

                     ' Index 0 and any index above 41 match no Case that stores anything, so they
                     ' are ignored.
                     Select Case iItem
                        Case 1
                           m_lKVDocID = cUtilities.StringToLong(szValue)
                        Case 2
                           m_lLineNum = cUtilities.StringToLong(szValue)
                        Case 3
                           m_lLinkedLineNo = cUtilities.StringToLong(szValue)
                        Case 4
                           m_eLineType = cUtilities.StringToInt(szValue)
                        Case 5
                           m_lOffset = cUtilities.StringToLong(szValue)
                        Case 6
                           m_eCourseStatus = cUtilities.StringToInt(szValue)
                        Case 7
                           m_lPriceLevel = cUtilities.StringToLong(szValue)
                        Case 8
                           m_lPrintGroup = cUtilities.StringToLong(szValue)
                        Case 9
                           m_lModifierNo = cUtilities.StringToLong(szValue)
                        Case 10
                           m_bErrorCorrected = cUtilities.StringToBoolean(szValue)
                        Case 11
                           m_lTextColour = cUtilities.StringToLong(szValue)
                        Case 12
                           m_iQty = cUtilities.StringToInt(szValue)
                        Case 13
                           m_szDesc = szValue
                        Case 14
                           m_dValue = cUtilities.StringToDouble(szValue)
                        Case 15
                           m_dCookingTimeMins = cUtilities.StringToDouble(szValue)
                        Case 16
                           m_dWeight = cUtilities.StringToDouble(szValue)
                        Case 17
                           m_lFlags1 = cUtilities.StringToInt(szValue)
                        Case 18
                           m_objDateTimeSold.Day = cUtilities.StringToInt(szValue)
                        Case 19
                           m_objDateTimeSold.Month = cUtilities.StringToInt(szValue)
                        Case 20
                           m_objDateTimeSold.Year = cUtilities.StringToInt(szValue)
                        Case 21
                           m_objDateTimeSold.Hour = cUtilities.StringToInt(szValue)
                        Case 22
                           m_objDateTimeSold.Minute = cUtilities.StringToInt(szValue)
                        Case 23
                           m_objDateTimeSold.Second = cUtilities.StringToInt(szValue)

                        Case 24
                           m_iSeatNo = cUtilities.StringToInt(szValue)
                        Case 25
                           ' This is the second source of m_iQty after index 12. Because the loop
                           ' runs in ascending order, a non-empty index 25 replaces the value from
                           ' index 12.
                           m_iQty = cUtilities.StringToInt(szValue)
                        Case 26
                           m_iQtyPos = cUtilities.StringToInt(szValue)
                        Case 27
                           m_iLineSeq = cUtilities.StringToInt(szValue)
                        Case 28
                           ' Comes from detail index 28 and is only stored here. The field is not
                           ' exposed by any property of this class.
                           m_lKPCatLinkedLineNo = cUtilities.StringToLong(szValue)
                        Case 29
                           m_bCourseAway = cUtilities.StringToBoolean(szValue)
                        Case 30
                           m_szPluModGUID = szValue
                        Case 31
                           m_szLinkedPluModGUID = szValue
                        Case 32
                           m_iKvSendSequence = cUtilities.StringToInt(szValue)
                        Case 33
                           m_lSalesGroup = cUtilities.StringToLong(szValue)
                        Case 34
                           m_lMajorGroup = cUtilities.StringToLong(szValue)
                        Case 35
                           m_iQSRItemNumber = cUtilities.StringToInt(szValue)
                        Case 36
                           m_iQSRParentItemNumber = cUtilities.StringToInt(szValue)
                        Case 37
                           m_iQsrCheckNo = cUtilities.StringToInt(szValue)
                        Case 38
                           m_iQsrCourseNo = cUtilities.StringToInt(szValue)
                        Case 39
                           m_eQsrItemType = cUtilities.StringToInt(szValue)
                        Case 40
                           m_dItemPrice = cUtilities.StringToDouble(szValue)
                        Case 41
                           m_bSoldAsCondiment = cUtilities.StringToBoolean(szValue)
                        ' Index 0 has an explicit Case so that it is visibly ignored.
                        Case 0


                     End Select
                  Catch exp As Exception

                  End Try
               End If
            Next

         End If
      End Sub

   End Class

End Class
