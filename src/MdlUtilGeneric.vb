' Provides string, byte and number helpers, plus helpers for an XML settings document. UtilString
' splits argument strings, converts between strings, byte arrays and hex text, formats numbers
' with engineering prefixes, and scores fuzzy pattern matches. MdlUtilXML builds or opens a
' document rooted at Config, and writes a new one to disk when the file is missing or has another
' root. It reads and writes child element text found by XPath queries. SetChildInnerText creates
' the child when its query finds nothing, so GetChildInnerText can read the value back later.
Imports System.Xml

Module UtilString
    ''' <param name="St">Stringa contenente gli argomenti separati da spazi e virgolette se contengono spazi.</param>
    Friend Function String2Collection(ByVal St As String) As Collection
        ' Each space outside quotes ends an argument, which is cut from the front of St, and the
        ' scan restarts there. Quotes are kept in the result, for example a "b c" d gives a, "b c"
        ' and d.
        Dim i As Integer
        Dim FlagQuotes As Boolean
        Dim Coll As New Collection
        i = 0
        FlagQuotes = False
        While i < St.Length
            Dim Car As String = St.Substring(i, 1)
            Select Case Car
                Case " " 'Confino gli spazi
                    'Per ogni spazio trovato aggiungo un'opzione
                    If Not FlagQuotes Then
                        Coll.Add(St.Substring(0, i))
                        St = St.Substring(i + 1)
                        ' Set to -1 so the increment below restarts the scan at position 0 of the
                        ' shortened string.
                        i = -1
                    End If
                Case """"
                    FlagQuotes = Not FlagQuotes
            End Select
            i += 1
        End While
        ' The text after the last split is always added, so empty input gives one empty item and
        ' two adjacent spaces give an empty item between them.
        Coll.Add(St)
        Return Coll
    End Function

    Friend Function String2ByteArray(ByVal StInput As String) As Byte()
        Dim Chars() As Char = StInput.ToCharArray()
        Dim Bytes() As Byte = New Byte(Chars.Length - 1) {}
        For i As Integer = 0 To Chars.Length - 1
            Bytes(i) = Asc(Chars(i))
        Next
        Return Bytes
    End Function

    Friend Function ByteArray2String(ByVal ArrayInput() As Byte, Optional ByVal MaxNumByte As Integer = -1) As String
        If ArrayInput Is Nothing Then Return ""
        ' -1 means the whole array. The limit is checked only after a byte is appended, so any
        ' other limit of 0 or less still yields the first byte.
        If MaxNumByte = -1 Then MaxNumByte = ArrayInput.Length
        ByteArray2String = ""
        Dim Car As Byte
        For Each Car In ArrayInput
            ByteArray2String &= Chr(Car)
            MaxNumByte -= 1 : If MaxNumByte <= 0 Then Exit For
        Next
        Return ByteArray2String
    End Function

    Friend Function ByteArray2Hex(ByVal ArrayInput() As Byte, Optional ByVal MaxNumByte As Integer = -1) As String
        If ArrayInput Is Nothing Then Return ""
        If MaxNumByte = -1 Then MaxNumByte = ArrayInput.Length
        ByteArray2Hex = ""
        Dim Car As Byte
        For Each Car In ArrayInput
            ' Pads to two digits, so bytes 10 and 255 give "0A FF " with a trailing space.
            If Car < 16 Then ByteArray2Hex &= "0"
            ByteArray2Hex &= Hex(Car) & " "
            MaxNumByte -= 1 : If MaxNumByte <= 0 Then Exit For
        Next
        Return ByteArray2Hex
    End Function

    ''' <summary>
    ''' St must not be empty, since its first character is read. A leading quote is dropped, and a
    ''' trailing one is dropped only when it is also present, so "abc" and "abc without a closing
    ''' quote both give abc.
    ''' </summary>
    Friend Function RemoveLeadTrailQuotes(ByVal St As String) As String
        If St.Substring(0, 1) = """" Then
            If St.Substring(St.Length - 1, 1) = """" Then
                Return St.Substring(1, St.Length - 2)
            Else
                Return St.Substring(1, St.Length - 1)
            End If
        Else
            Return St
        End If
    End Function

    Friend Function NoACapo(ByVal St As String) As String
        ' At most two line-break characters are stripped at each end, which removes one CR LF
        ' pair.
        If St.StartsWith(vbCr) Or St.StartsWith(vbLf) Then St = St.Substring(1)
        If St.StartsWith(vbCr) Or St.StartsWith(vbLf) Then St = St.Substring(1)
        If St.EndsWith(vbCr) Or St.EndsWith(vbLf) Then St = St.Substring(0, St.Length - 1)
        If St.EndsWith(vbCr) Or St.EndsWith(vbLf) Then St = St.Substring(0, St.Length - 1)
        NoACapo = St
    End Function

    Friend Function GetLine(ByRef St As String) As String
        Dim posA As Integer = St.IndexOf(vbCr)
        Dim posB As Integer = St.IndexOf(vbLf)
        ' Takes the LF position when LF comes before the CR. An LF at position 0 is ignored here.
        If posB < posA And posB > 0 Then posA = posB
        ' Without a CR, the LF position is used.
        If posA < 0 Then posA = posB
        ' A break at position 0, or no break at all, returns the whole string and empties St.
        ' Otherwise the trimmed text before the break is returned and the trimmed rest stays in
        ' St, so "ab" CR LF "cd" returns ab and leaves cd.
        If posA > 0 Then
            GetLine = St.Substring(0, posA).Trim
            St = NoACapo(St.Substring(posA + 1).Trim)
        Else
            GetLine = St
            St = ""
        End If
    End Function

    Friend Function Num2Eng(ByVal Numero As Double) As String
        Dim Decine As Byte = 0
        If Numero = 0 Then Return "0"
        Num2Eng = ""
        If Numero < 0 Then Num2Eng &= "-" : Numero = -Numero
        If Numero >= 1 Then
            ' The integer part of the base-10 logarithm is the power of ten of the leading digit.
            ' The loop below lowers it to a multiple of three, so 12345 becomes 12.345 with Decine
            ' 3 and prints 12.35K.
            Decine = Int(Math.Log10(Numero))
            Numero /= (10 ^ Decine)
            Do While Decine Mod 3 <> 0
                Decine -= 1
                Numero *= 10
            Loop
            Num2Eng &= Format$(Numero, "0.##")
            Select Case Decine
                Case 0
                Case 3 : Num2Eng &= "K"
                Case 6 : Num2Eng &= "M"
                Case 9 : Num2Eng &= "G"
                Case 12 : Num2Eng &= "T"
                ' Powers beyond 12 fall back to exponent notation, so 1e15 gives 1E15.
                Case Else : Num2Eng &= "E" & Decine
            End Select
        Else
            ' Multiplies up to a leading digit of at least one, then on to a multiple of three.
            ' The 255 cap keeps the Byte counter in range. For example, 0.00047 reaches Decine 6
            ' and 470, printing 470u.
            Do Until Numero >= 1 Or Decine = 255
                Decine += 1
                Numero *= 10
            Loop
            Do Until Decine Mod 3 = 0 Or Decine = 255
                Decine += 1
                Numero *= 10
            Loop
            Num2Eng &= Format$(Numero, "0.##")
            Select Case Decine
                Case 0
                Case 3 : Num2Eng &= "m"
                Case 6 : Num2Eng &= "u"
                Case 9 : Num2Eng &= "n"
                Case 12 : Num2Eng &= "p"
                Case 15 : Num2Eng &= "f"
                Case Else : Num2Eng &= "E-" & Decine
            End Select
        End If
        Return Num2Eng
    End Function

    Friend Function Now2LogString() As String
        ' Local time in sortable form with a trailing space, ready to prefix a log message.
        Return DateTime.Now.ToString("yyyyMMdd HHmmss ")
    End Function

    Friend Function String2Num(ByVal St As String) As Integer
        If St = "" Then Return 0
        Dim Num As String = ""
        ' Collects leading characters that IsNumeric accepts one by one, so "42abc" gives 42.
        While IsNumeric(St.Substring(0, 1))
            Num &= St.Substring(0, 1)
            St = St.Substring(1)
            If St = "" Then Exit While
        End While
        Try
            ' Text with no leading digits, or a value too large for Integer, fails the conversion
            ' and yields 0.
            String2Num = CType(Num, Integer)
        Catch
            String2Num = 0
        End Try
    End Function

    Friend Function Hex2(ByVal Dato As Byte) As String
        Hex2 = ""
        ' Appending the number 0 adds the character "0", so 10 gives "0A".
        If Dato < 16 Then Hex2 &= 0
        Hex2 &= Hex(Dato)
    End Function

    Friend Function Byte2Hex(ByVal St As String) As String
        Dim i As Integer
        Dim Byte1 As Byte
        Byte2Hex = ""
        For i = 1 To Len(St)
            ' Uses each character's Asc code, formatted like ByteArray2Hex.
            Byte1 = Asc(Mid$(St, i, 1))
            If Byte1 < 16 Then Byte2Hex &= 0
            Byte2Hex &= Hex$(Byte1) & " "
        Next
    End Function

    Friend Function Hex2Byte(ByVal St As String) As String
        Dim Byte1 As Byte
        St = Trim$(St)
        Hex2Byte = ""
        Do While Len(St) > 0
            Byte1 = Val("&h" & Mid$(St, 1, 2))
            ' Spaces between pairs are trimmed, so "0A FF" and "0AFF" both give the characters
            ' with codes 10 and 255.
            St = Trim$(Mid$(St, 3))
            Hex2Byte &= Chr(Byte1)
        Loop
        Return Hex2Byte
    End Function

    ''' <summary>
    ''' Finds the pattern's characters in order within the base, ignoring case. The percentage found
    ''' is divided by one plus the number of gaps after a matched run. For example, base "abc" with
    ''' pattern "ac" gives 100/2 = 50. Mismatches before the first match cost nothing. An empty
    ''' pattern is all found and gives 100.
    ''' </summary>
    Friend Function StringPatternMatchRate(ByVal StringBase As String, ByVal Pattern As String) As Byte
        'Cerca una stringa all'interno del campo data e ritorna la rata di corrispondenza
        Dim CB() As Char = StringBase.ToLower.ToCharArray
        Dim CP() As Char = Pattern.ToLower.ToCharArray
        Dim i As Integer = 0
        Dim PI As Integer = 0
        Dim Match As Integer = 0
        Dim LastMatch As Byte = 0
        Dim Miss As Integer = 0
        If CP.Length = 0 Then Return 100
        ' Stops once the pattern is used up, so any base text after a full match costs nothing.
        Do Until i >= CB.Length Or PI >= CP.Length
            If CB(i) = CP(PI) Then
                PI += 1
                Match += 1
                LastMatch = 1
            Else
                ' LastMatch is 1 only right after a match, so a run of misses counts as a single
                ' gap.
                Miss += LastMatch
                LastMatch = 0
            End If
            i += 1
        Loop
        ' The Double result is rounded into a Byte, so base "ab" with pattern "abc" gives 2/3*100
        ' = 66.67, returned as 67.
        Return Match / CP.Length * 100 / (Miss + 1)
    End Function

End Module
Module MdlUtilXML
    Friend Function GetNewXmlDocument() As XmlDocument
        GetNewXmlDocument = New XmlDocument
        ' A new XmlDocument has no children, so this branch always builds Config with AppName and
        ' AppVersion children.
        If Not GetNewXmlDocument.HasChildNodes Then
            'Aggiungo il node Config
            Dim Nodo As XmlNode = GetNewXmlDocument.CreateNode(XmlNodeType.Element, "Config", "")
            GetNewXmlDocument.AppendChild(Nodo)
            Nodo = GetNewXmlDocument.CreateNode(XmlNodeType.Element, "AppName", "")
            Nodo.InnerText = Application.ProductName
            GetNewXmlDocument.FirstChild.AppendChild(Nodo)
            Nodo = GetNewXmlDocument.CreateNode(XmlNodeType.Element, "AppVersion", "")
            Nodo.InnerText = AppVersion()
            GetNewXmlDocument.FirstChild.AppendChild(Nodo)
        End If
    End Function

    ''' <summary>
    ''' Creates an element without attaching it anywhere. An empty value leaves it with no text.
    ''' </summary>
    Friend Function GetNewXmlNode(ByVal ObjDocument As XmlDocument, ByVal NomeNodo As String, ByVal ValoreNodo As String) As XmlNode
        GetNewXmlNode = ObjDocument.CreateNode(XmlNodeType.Element, NomeNodo, "")
        If Not ValoreNodo = "" Then
            'Aggiungo il node
            GetNewXmlNode.InnerText = ValoreNodo
        End If
    End Function

    Friend Function OpenXML(ByVal Path As String) As XmlDocument
        OpenXML = New XmlDocument
        ' With no resolver, external resources such as DTDs are not fetched during Load.
        OpenXML.XmlResolver = Nothing
        Try
            OpenXML.Load(Path)
        Catch When Not IO.File.Exists(Path)
            ' Only a missing file is made anew. One that exists but cannot be loaded is left as it
            ' is, and the error goes to the caller.
        End Try
        If OpenXML.HasChildNodes Then
            ' Any document whose root element is not Config is discarded, and the file at Path is
            ' overwritten with a new one.
            If Not OpenXML.DocumentElement.Name = "Config" Then OpenXML.RemoveAll()
        End If
        If Not OpenXML.HasChildNodes Then 'Creo un nuovo file xml
            OpenXML = GetNewXmlDocument()
            OpenXML.Save(Path)
        End If
    End Function

    Friend Function GetChildInnerText(ByVal Nodo As XmlNode, ByVal Query As String) As String
        ' Only the first match of the XPath query, relative to Nodo, is used. When nothing
        ' matches, the item is Nothing and the result is an empty string.
        Nodo = Nodo.SelectNodes(Query).Item(0)
        If Nodo Is Nothing Then Return ""
        Return Nodo.InnerText
    End Function

    Friend Function GetChildNode(ByVal Nodo As XmlNode, ByVal Query As String) As XmlNode
        ' Returns the first match, or Nothing when the query finds none.
        Return Nodo.SelectNodes(Query).Item(0)
    End Function

    Friend Sub SetChildInnerText(ByVal Nodo As XmlNode, ByVal Query As String, ByVal Text As String)
        Dim NodoFiglio As XmlNode = Nodo.SelectNodes(Query).Item(0)
        If NodoFiglio Is Nothing Then
            Dim Documento As XmlDocument = Nodo.OwnerDocument
            ' A document is its own owner, and its OwnerDocument is Nothing, so the node itself is
            ' used to create the child.
            If Documento Is Nothing Then Documento = CType(Nodo, XmlDocument)
            ' The query text becomes the new element's name, so it must be a valid element name
            ' whenever nothing matches.
            NodoFiglio = Documento.CreateNode(XmlNodeType.Element, Query, "")
            Nodo.AppendChild(NodoFiglio)
        End If
        NodoFiglio.InnerText = Text
    End Sub

End Module
