''' <summary>
''' Scans a JSON string character by character rather than parsing it fully. Field names match
''' ignoring case, and each field keeps its values in order of appearance, so record n of a field is
''' simply its nth occurrence in the text. Records line up across fields only when every record
''' carries every field.
''' </summary>
Public Class cJSONDecoderEx

    Private m_szJSONString As String
    Private m_arrValues As New Hashtable
    Private m_iRecNo As Integer = 0
    Private m_iMaxRecPos As Integer = 0

    Public Sub New(ByVal szJSONString As String)

        m_szJSONString = szJSONString

    End Sub

    ''' <summary>
    ''' Reads the value at the current record, which starts at 1 after Decode. An unknown field or a
    ''' record past the end gives an empty string.
    ''' </summary>
    Public Function GetString(ByVal szField As String) As String
        ' non-object
        If m_arrValues.ContainsKey(szField.ToLower) Then
            Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
            Return objVal.GetValue(m_iRecNo)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Number of times the field was found as a non-object key during Decode, across every object
    ''' path.
    ''' </summary>
    Public ReadOnly Property [MaxObjects](ByVal szField As String) As Integer
        Get
            If m_arrValues.ContainsKey(szField.ToLower) Then
                Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
                Return objVal.ObjectCount
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' szObject is a path as Decode recorded it: dot-separated object keys such as "order.items",
    ''' with ".n" suffixes for repeats. The first path that matches, ignoring case, wins.
    ''' </summary>
    Public Function GetString(ByVal szField As String, ByVal szObject As String) As String
        If m_arrValues.ContainsKey(szField.ToLower) Then
            Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
            Return objVal.GetValue(szField, szObject)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' CDbl uses the current culture. Empty or non-numeric text gives 0.
    ''' </summary>
    Public Function GetDouble(ByVal szField As String) As Double
        If m_arrValues.ContainsKey(szField.ToLower) Then
            Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
            Dim dblValue As Double = 0
            Try
                dblValue = CDbl(objVal.GetValue(m_iRecNo))
            Catch ex As Exception
                dblValue = 0
            End Try
            Return dblValue
        Else
            Return 0.0R
        End If
    End Function

    ''' <summary>
    ''' CLng rounds fractions to the nearest even number, so "2.5" gives 2. Text that cannot convert
    ''' gives 0.
    ''' </summary>
    Public Function GetLong(ByVal szField As String) As Long
        If m_arrValues.ContainsKey(szField.ToLower) Then
            Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
            Dim lngValue As Long = 0
            Try
                lngValue = CLng(objVal.GetValue(m_iRecNo))
            Catch ex As Exception
                lngValue = 0
            End Try
            Return lngValue
        Else
            Return 0
        End If
    End Function

    Public Function GetLong(ByVal szField As String, ByVal szObject As String) As Long
        If m_arrValues.ContainsKey(szField.ToLower) Then
            Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
            Dim lngValue As Long = 0
            Try
                lngValue = CLng(objVal.GetValue(szField, szObject))
            Catch ex As Exception
                lngValue = 0
            End Try
            Return lngValue
        Else
            Return 0
        End If
    End Function


    Public Function GetDouble(ByVal szField As String, ByVal szObject As String) As Double
        If m_arrValues.ContainsKey(szField.ToLower) Then
            Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
            Dim dblValue As Double = 0
            Try
                dblValue = CDbl(objVal.GetValue(szField, szObject))
            Catch ex As Exception
                dblValue = 0
            End Try
            Return dblValue
        Else
            Return 0.0R
        End If
    End Function

    Public Function GetInteger(ByVal szField As String) As Integer
        If m_arrValues.ContainsKey(szField.ToLower) Then
            Dim objVal As cValueStruct = m_arrValues(szField.ToLower)
            Dim iValue As Integer = 0
            Try
                iValue = CInt(objVal.GetValue(m_iRecNo))
            Catch ex As Exception
                iValue = 0
            End Try
            Return iValue
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Before Decode both counters are 0, so EOF is False. After a Decode that found no values, EOF
    ''' is True at once.
    ''' </summary>
    Public ReadOnly Property EOF() As Boolean
        Get
            If m_iRecNo > m_iMaxRecPos Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Stops one past the last record, so EOF stays True and further calls do nothing.
    ''' </summary>
    Public Sub MoveNext()
        If m_iRecNo <= m_iMaxRecPos Then
            m_iRecNo += 1
        End If
    End Sub


    ''' <summary>
    ''' The first pass finds every "key": pair to build object paths and the list of scalar field
    ''' names. The second pass finds every occurrence of each field and cuts out its value. Returns
    ''' True when at least one scalar field was found.
    ''' </summary>
    Public Function Decode() As Boolean

        m_arrValues.Clear()

        Dim iOffset As Integer
        Dim iValLen As Integer
        Dim iStartPos As Integer
        Dim iLen As Integer
        Dim szFieldName As String
        Dim objValue As cValueStruct
        Dim szField As String
        Dim szValue As String
        Dim c As Char
        Dim cPrev As Char
        Dim iPos As Integer
        Dim iRecNo As Integer


        Dim iStartField As Integer
        Dim iEndPos As Integer
        Dim bBracketsOK As Boolean
        Dim bQuoteFound As Boolean
        Dim szObjectName As String = String.Empty
        Dim iLastDotPos As Integer


        Dim arrArrayOpens As New Stack(Of Boolean)

        m_iMaxRecPos = 0
        '==================
        'The value of the object is copied first,then the object fields are processed


        '==============================EXPERIMENTAL FULL RECORDSET TO JSON DECODER WITH OBJECTS=========================

        ' Rebuild for full decoding
        m_iRecNo = 1
        ' Loop JSON String
        For Each c In m_szJSONString
            '==============================================
            ' Close off an object so that we build the right name

            ' We have reached the end of the object
            ' So take the object name down to the last DOT

            ' Each '[' notes whether it opens an array of objects ("[{"), the only kind of array
            ' that a key adds to the path.
            If c = "[" Then
                arrArrayOpens.Push(iPos + 1 < m_szJSONString.Length AndAlso m_szJSONString.Chars(iPos + 1) = "{")
            End If

            If c = "]" AndAlso arrArrayOpens.Count > 0 AndAlso arrArrayOpens.Pop() Then
                ' A ']' that closes an array of objects drops the last path segment, so "a.b.c"
                ' becomes "a.b". A path with no dot becomes empty.
                iLastDotPos = -1
                For iLen2 As Integer = szObjectName.Length - 2 To 0 Step -1
                    If szObjectName.Chars(iLen2) = "." Then
                        iLastDotPos = iLen2
                        Exit For
                    End If
                Next
                If iLastDotPos > -1 Then
                    ' Found a dot OK, so truncate the string at the dot position
                    szObjectName = Mid(szObjectName, 1, iLastDotPos)
                Else
                    szObjectName = String.Empty
                End If
            End If

            '==============================================
            ' Get fields in objects here
            ' Field name is just before the colon and is a character based value
            If c = ":" AndAlso cPrev = Chr(34) Then

                ' Find this fields string
                ' 1) Is it an object or a plain value/string
                ' 2) Get the field name of this field
                ' Search FORWARD until we spot an open bracket { (object) or a character in the data (some kind of string item or number or date or time etc)
                iStartPos = iPos + 1
                bBracketsOK = False
                ' The key opens an object only when the first non-space character after the colon
                ' is '{', or '[' immediately followed by '{'. Arrays of scalars, and "[ {" with a
                ' space, are handled as plain values.
                For iLen = iStartPos To m_szJSONString.Length - 1
                    If m_szJSONString.Chars(iLen) = "{" Or m_szJSONString.Chars(iLen) = "[" Then
                        If m_szJSONString.Chars(iLen) = "[" AndAlso m_szJSONString.Chars(iLen + 1) <> "{" Then
                            ' If array but not containing objects, then just move on
                            Exit For
                        End If
                        ' Object detected
                        bBracketsOK = True
                        Exit For
                    End If
                    ' Move on as not reached end of string yet
                    If m_szJSONString.Chars(iLen) <> " " Then
                        Exit For
                    End If
                Next

                ' Then search backwards until we find the name of the object field
                iStartField = -1
                ' Walks back from the last character of the name to its opening quote. At the top
                ' level it stops there. Inside an object it carries on over commas and spaces, and
                ' a '}' found there means the previous object closed, so one path level is
                ' dropped. Newlines, tabs and a second '}' are not stepped over, so at most one
                ' level is dropped per key.
                iStartPos = iPos - 2
                bQuoteFound = False
                If iStartPos > 0 Then
                    For iLen = iStartPos To 0 Step -1

                        ' First check for any object delimiters for the object we are looking at
                        If bQuoteFound = False Then

                            ' First find a starting delimiter
                            ' "
                            If m_szJSONString.Chars(iLen) = Chr(34) Then
                                iStartField = iLen
                                If szObjectName.Length = 0 Then
                                    Exit For
                                End If
                                bQuoteFound = True
                            End If

                        Else

                            ' Once we have found the field we can then actually start to extract characters 
                            ' until another { object or , field token or '"' value is reached
                            ' If we come to an object ending { then just treat it as a comma

                            ' Finally if we come to an opening object [ then we can just end there
                            ' OR just strip out the multiple entry for the object and don't process any more
                            ' just the first item as it currently is

                            ' Real objects are { ......}

                            ' Check for end of object
                            If m_szJSONString.Chars(iLen) = "}" Then

                                ' Find position of LAST DOT
                                iLastDotPos = -1
                                For iLen2 As Integer = szObjectName.Length - 2 To 0 Step -1
                                    If szObjectName.Chars(iLen2) = "." Then
                                        iLastDotPos = iLen2
                                        Exit For
                                    End If
                                Next

                                If iLastDotPos > -1 Then
                                    ' Found a dot OK, so truncate the string at the dot position
                                    szObjectName = Mid(szObjectName, 1, iLastDotPos)
                                Else
                                    ' Did not find a dot, so must be last dot in object and nested levels, so blank
                                    szObjectName = String.Empty
                                End If

                                Exit For

                            ElseIf m_szJSONString.Chars(iLen) = "," OrElse m_szJSONString.Chars(iLen) = " " Then
                                ' Do nothing at this point!!!
                            Else
                                ' Not found a delimiter, so exit!
                                Exit For
                            End If

                        End If
                    Next
                End If

                ' If we have a valid name position then extract start to end

                If iStartField > -1 Then
                    ' Mid is 1-based, so this takes the characters between the quotes. For {"ab":
                    ' the quote is at 1 and the colon at 5, giving Mid(s, 3, 2) = "ab".
                    iLen = iPos - (iStartField + 2)
                    szFieldName = Mid(m_szJSONString, iStartField + 2, iLen)
                    iValLen = szFieldName.Length


                    ' An object key extends the path rather than storing a value. Its contents are
                    ' reached through the keys inside it.
                    If bBracketsOK Then
                        ' WE FOUND AN OBJECT

                        ' WE FOUND A COMPLEX OBJECT

                        ' So set up new object name
                        ' Then find value of the object if it has one !!!
                        If szObjectName.Length > 0 Then
                            szObjectName = szObjectName & "."
                        End If
                        szObjectName = szObjectName & szFieldName

                    Else

                        ' Normal property or value

                        ' Get or Create new object
                        If m_arrValues.ContainsKey(szFieldName.ToLower) = False Then
                            objValue = New cValueStruct(szFieldName)
                            m_arrValues.Add(szFieldName.ToLower, objValue)
                        Else
                            objValue = CType(m_arrValues(szFieldName.ToLower), cValueStruct)
                        End If

                        ' Add the record with the right record number
                        objValue.AddObjectString(szObjectName)

                    End If


                End If

            End If
            '==============================

            cPrev = c
            ' Next char
            iPos += 1

        Next


        ' Loop through and get all the data values
        iOffset = 0
        iRecNo = 1
        Dim objEnum As IDictionaryEnumerator = m_arrValues.GetEnumerator
        Do While objEnum.MoveNext                       'loop through the hashtable

            Dim de As DictionaryEntry = CType(objEnum.Current, DictionaryEntry)
            objValue = CType(de.Value, cValueStruct)

            szField = Chr(34) & objValue.m_szFieldName & Chr(34) & ":"

            ' Find next field instance
            iOffset = 0
            iRecNo = 0
            Do
                ' The search ignores case and covers the whole string, so hits where the same name
                ' opens an object also count as records.
                iStartPos = m_szJSONString.IndexOf(szField, iOffset, StringComparison.CurrentCultureIgnoreCase)
                ' Reset Offset
                If iStartPos > -1 Then
                    iOffset = iStartPos + 1
                    iRecNo += 1

                    Dim cFirst As Char = m_szJSONString.Chars(iStartPos + szField.Length)

                    ' Start at end of the field name + 1
                    iStartPos += szField.Length

                    ' Only a quote directly after the colon marks a string value. With a space in
                    ' between, the value starts at the space and keeps its quotes.
                    If m_szJSONString.Chars(iStartPos) = Chr(34) Then
                        ' Now allow for an open string
                        iStartPos += 1
                        ' And we are searching for a , ending
                        iValLen = 0
                    Else
                        iValLen = 1
                    End If

                    iEndPos = -1
                    Dim bStringClosed As Boolean
                    Dim bEscaped As Boolean = False
                    ' For a string value, terminators are ignored until the closing quote, so
                    ' commas and braces inside the text are kept; a quote escaped with '\' does
                    ' not close it. An unquoted value ends at the first ',' or '}'.
                    If cFirst = Chr(34) Then
                        bStringClosed = False
                    Else
                        bStringClosed = True
                    End If

                    For iLen = iStartPos To m_szJSONString.Length
                        ' Detect an open string and ignore , inside value
                        If m_szJSONString.Chars(iLen) = Chr(34) AndAlso Not bEscaped Then
                            bStringClosed = True
                        End If
                        bEscaped = (m_szJSONString.Chars(iLen) = "\" AndAlso Not bEscaped)
                        If m_szJSONString.Chars(iLen) = "," Then
                            If bStringClosed = True Then
                                iEndPos = iLen
                                Exit For
                            End If
                        End If
                        ' Detect an open object and ignore } inside value
                        If m_szJSONString.Chars(iLen) = "}" Then
                            If bStringClosed = True Then
                                iEndPos = iLen
                                Exit For
                            End If
                        End If
                        iValLen += 1
                    Next


                    If iEndPos > -1 Then
                        ' If we have a blank value and is null then use that instead
                        If iValLen > 0 Then
                            ' Takes iValLen - 1 characters. "a":"xy", counts 3 and yields xy
                            ' without the quotes; "a":12, also counts 3 and yields 12. "a":"",
                            ' yields an empty value.
                            szValue = Mid(m_szJSONString, iStartPos + 1, iValLen - 1)

                            objValue.AddValue(iRecNo, szValue)

                            ' The highest occurrence count over all fields sets the last record
                            ' that EOF allows.
                            If iRecNo > m_iMaxRecPos Then
                                m_iMaxRecPos = iRecNo
                            End If

                        End If
                    End If

                Else
                    Exit Do
                End If
            Loop

        Loop


        If m_arrValues.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Holds one field's values by occurrence and, in the same order, the object path of each
    ''' occurrence.
    ''' </summary>
    Private Class cValueStruct
        Private m_arrValues As String()
        Private m_arrObjectFields As String()
        Private m_iObjects As Integer = 0

        Public ReadOnly Property ObjectCount() As Integer
            Get
                Return m_iObjects
            End Get
        End Property

        Private m_objFields As New Hashtable


        ''' <summary>
        ''' A reference type, so the count can be raised in place while it sits in the Hashtable.
        ''' </summary>
        Private Class cCount
            Public m_iCount As Integer
        End Class


        ''' <summary>
        ''' Decode calls this with 1, 2, 3… for each field, so the array grows by one each call. A
        ''' smaller number would shrink it.
        ''' </summary>
        Public Sub AddValue(ByVal iRecNo As Integer, ByVal szVal As String)

            ' Add a value into the array, resizing as necessary
            If m_arrValues Is Nothing Then
                ReDim m_arrValues(iRecNo - 1)
            Else
                ReDim Preserve m_arrValues(iRecNo - 1)
            End If

            ' Set the value
            m_arrValues(iRecNo - 1) = szVal

        End Sub

        ''' <summary>
        ''' A repeated path gets numbered: the earlier plain entry becomes path.1 and the new one
        ''' path.2, a third path.3 and so on. At the top level the path is empty, so these become ".1",
        ''' ".2" and ".3".
        ''' </summary>
        Public Sub AddObjectString(ByVal szVal As String)

            Dim objCount As cCount

            If m_objFields.ContainsKey(szVal) Then
                objCount = CType(m_objFields(szVal), cCount)
            Else
                objCount = New cCount
                m_objFields.Add(szVal, objCount)
            End If

            objCount.m_iCount += 1

            '============ Old look up system ===============

            ' Add a value/object into the array, resizing as necessary
            If m_iObjects > 0 Then
                ' First see if this object name needs changing to a counter
                Dim iLen As Integer
                For iLen = 0 To m_arrObjectFields.Length - 1
                    If m_arrObjectFields(iLen).ToLower = szVal.ToLower Then
                        ' So change original field to the current count at that time
                        ' So we have an incremental counter starting at 0
                        ' Add one to count
                        m_arrObjectFields(iLen) &= "." & (objCount.m_iCount - 1)
                        ' Change the pretender string!
                        szVal = szVal & "." & objCount.m_iCount
                        Exit For
                    End If
                Next
                ' The third and later entries of a path are numbered too.
                If objCount.m_iCount > 2 Then szVal = szVal & "." & objCount.m_iCount
            End If

            ' Add into the array
            If m_iObjects = 0 Then
                ReDim m_arrObjectFields(m_iObjects)
            Else
                ReDim Preserve m_arrObjectFields(m_iObjects)
            End If

            m_arrObjectFields(m_iObjects) = szVal

            m_iObjects += 1

        End Sub

        ''' <summary>
        ''' iRecNo is 1-based. A number past the end gives an empty string.
        ''' </summary>
        Public ReadOnly Property GetValue(ByVal iRecNo As Integer) As String
            Get
                If m_arrValues IsNot Nothing Then
                    If m_arrValues.Length >= iRecNo Then
                        Return m_arrValues(iRecNo - 1)
                    Else
                        Return String.Empty
                    End If
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the value at the index of the first path matching szObject, ignoring case, or an
        ''' empty string if none matches.
        ''' </summary>
        Public ReadOnly Property GetValue(ByVal szField As String, ByVal szObject As String) As String
            Get
                If m_arrObjectFields IsNot Nothing Then
                    Dim iLen As Integer = 0
                    Dim iPos As Integer = -1
                    For Each s As String In m_arrObjectFields
                        If s IsNot Nothing Then
                            If s.ToLower = szObject.ToLower Then
                                iPos = iLen
                                Exit For
                            End If
                        End If
                        iLen += 1
                    Next

                    If (iPos > -1) Then
                        If m_arrValues IsNot Nothing Then
                            If m_arrValues.Length >= iPos + 1 Then
                                Return m_arrValues(iPos)
                            End If
                        End If
                    End If

                End If

                Return String.Empty

            End Get
        End Property
        Public Sub New(ByVal szFieldName As String)
            m_szFieldName = szFieldName
        End Sub
        Public m_szFieldName As String
    End Class

End Class
