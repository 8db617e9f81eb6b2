''' <summary>
''' The ticket decoding rules that the ticket job rests on: cKVTicket.AddHeader and
''' cKVTicket.cKVTicketDet.DecodePacket, by field position.
''' </summary>
Public Class TicketDecodingTests

    ''' <summary>
    ''' Builds a positional record of iCount slots with the record type in slot 0, then reads
    ''' arrPairs as (position, value) pairs: Fields("H", 85, 10, "12") gives 85 slots with "H" at 0
    ''' and "12" at 10. Slots not named stay Nothing, so arrPairs needs an even length and positions
    ''' below iCount.
    ''' </summary>
    Friend Shared Function Fields(ByVal szType As String, ByVal iCount As Integer, ParamArray arrPairs() As Object) As String()
        Dim arrFields(iCount - 1) As String
        arrFields(0) = szType
        For n As Integer = 0 To arrPairs.Length - 1 Step 2
            arrFields(CInt(arrPairs(n))) = CStr(arrPairs(n + 1))
        Next
        Return arrFields
    End Function

    ''' <summary>
    ''' Every header here is an 85-slot "H" record fed to a fresh ticket.
    ''' </summary>
    Private Shared Function Header(ParamArray arrPairs() As Object) As cKVTicket
        Dim objTicket As New cKVTicket
        objTicket.AddHeader(Fields("H", 85, arrPairs))
        Return objTicket
    End Function

    ''' <summary>
    ''' Every detail here is a 42-slot "D" record decoded into a fresh line.
    ''' </summary>
    Private Shared Function Detail(ParamArray arrPairs() As Object) As cKVTicket.cKVTicketDet
        Dim objDet As New cKVTicket.cKVTicketDet
        objDet.DecodePacket(Fields("D", 42, arrPairs))
        Return objDet
    End Function

    <Fact>
    Public Sub TableNameFollowsTrackTypeAndWebOrder()
        ' With the table at 10, track type 2 or 9 gives the bare table, 3 adds "Tab:" and 1 gives
        ' an empty name. Web order type at 56 overrides this: 1 takes the name from 71, and 2
        ' takes it from 41.
        Assert.Equal("12", Header(10, "12", 11, "2").TableName)
        Assert.Equal("Tab:12", Header(10, "12", 11, "3").TableName)
        Assert.Equal("", Header(10, "12", 11, "1").TableName)
        Assert.Equal("12", Header(10, "12", 11, "9").TableName)
        Assert.Equal("Web:W55", Header(10, "12", 11, "2", 56, "1", 71, "W55").TableName)
        Assert.Equal("Web:4321", Header(10, "12", 11, "2", 41, "4321", 56, "2").TableName)
    End Sub

    <Fact>
    Public Sub TrainingIsSetForTrainingAndEngineerSales()
        Assert.False(Header(12, "0").Training)
        Assert.True(Header(12, "1").Training)
        Assert.True(Header(12, "2").Training)
    End Sub

    <Fact>
    Public Sub TotalsAndNumbersReadWithDotDecimalsInAnyCulture()
        ' de-DE uses a comma as decimal separator, so "10.50" must still read as 10.5. The saved
        ' culture is restored in Finally so later tests keep their own culture.
        Dim objCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim objTicket As cKVTicket = Header(63, "1001", 64, "True", 65, "2", 66, "10.50", 67, "2.10", 68, "12.60", 28, "4")
            Assert.Equal(10.5, objTicket.SubTotal)
            Assert.Equal(2.1, objTicket.TaxTotal)
            Assert.Equal(12.6, objTicket.Total)
            Assert.Equal(1001, objTicket.QSRCheckNo)
            Assert.Equal(2, objTicket.CourseNumber)
            Assert.Equal(4, objTicket.Covers)
            Assert.True(objTicket.NewQSRCheck)
            ' The detail's 2.5 minutes comes back as 150 seconds under the same culture.
            Assert.Equal(150, Detail(15, "2.5").CookingTime)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = objCulture
        End Try
    End Sub

    <Fact>
    Public Sub NewCheckFlagTakesTrueOrANonZeroNumber()
        Assert.True(Header(64, "true").NewQSRCheck)
        Assert.True(Header(64, "1").NewQSRCheck)
        Assert.True(Header(64, "-1").NewQSRCheck)
        Assert.False(Header(64, "0").NewQSRCheck)
        Assert.False(Header(64, "no").NewQSRCheck)
        Assert.False(Header(64, "").NewQSRCheck)
    End Sub

    <Fact>
    Public Sub BadOrPlaceholderHeaderFieldsLeaveTheValueAndTheRestIsRead()
        ' A second AddHeader on the same ticket shows that unreadable values ("x", ChrW(2)) keep
        ' the earlier 5 and 3. Later fields in the same record are still taken.
        Dim objTicket As cKVTicket = Header(3, "5", 28, "3")
        objTicket.AddHeader(Fields("H", 64, 3, "x", 28, ChrW(2), 38, "Alice", 63, "77"))
        Assert.Equal(5, objTicket.EcrNo)
        Assert.Equal(3, objTicket.Covers)
        Assert.Equal("Alice", objTicket.ClerkName)
        Assert.Equal(77, objTicket.QSRCheckNo)
    End Sub

    <Fact>
    Public Sub CookingTimeIsSentInSeconds()
        Assert.Equal(150, Detail(15, "2.5").CookingTime)
        ' Zero and a missing field (Nothing at 15) both give 0.
        Assert.Equal(0, Detail(15, "0").CookingTime)
        Assert.Equal(0, Detail().CookingTime)
    End Sub

    <Fact>
    Public Sub QuantityAtPosition25WinsOverPosition12()
        ' A non-empty value at 25 replaces 12. An empty one falls back to 12, and non-numeric text
        ' gives 0.
        Assert.Equal(3, Detail(12, "2", 25, "3").Qty)
        Assert.Equal(2, Detail(12, "2", 25, "").Qty)
        Assert.Equal(0, Detail(12, "abc").Qty)
    End Sub

    <Fact>
    Public Sub DetailFieldsDecodeByPosition()
        ' Line type "1" maps to eLine and item type "6" maps to eCondiment.
        Dim objDet As cKVTicket.cKVTicketDet = Detail(4, "1", 10, "1", 13, "Burger", 35, "7", 37, "1001", 38, "2", 39, "6", 40, "5.25", 41, "True")
        Assert.Equal(cKVTicket.cKVTicketDet.eNumKV2LineType.eLine, objDet.LineType)
        Assert.True(objDet.Corrected)
        Assert.Equal("Burger", objDet.Description)
        Assert.Equal(7, objDet.QsrItemNumber)
        Assert.Equal(1001, objDet.QsrCheckNo)
        Assert.Equal(2, objDet.QsrCourseNo)
        Assert.Equal(cKVTicket.cKVTicketDet.eNumItemTypes.eCondiment, objDet.QsrItemType)
        Assert.Equal(5.25, objDet.ItemPrice)
        Assert.True(objDet.SoldAsCondiment)
    End Sub

End Class
