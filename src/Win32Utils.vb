' Gathers shared helpers for reading settings from an XML file, converting numbers and colours
' between bases and hex text, emulating 32-bit shifts, centring windows, starting or ending
' processes and turning key events into numbers. The XML helpers form a chain: ReadXML loads a
' file and returns its "root" elements, and the other XML readers take that list and walk its
' first root, whose children are sections and whose grandchildren are records or value nodes.
' ReadXMLNode flattens one node's children into a CollectionVars keyed by upper-cased child name,
' and GetXmlFieldParam and GetXmlFieldsSection build on it. hextocolor relies on hexfill and
' BaseConvert, and LongToRGBHex relies on toHex.
Imports System.IO
Imports SBSTools
Imports System.Xml
Imports System.Windows.Forms
Imports System.Drawing

Public Class Win32Utils


    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (pDest As Object, pSrc As Object, ByVal ByteLen As Long)
    Private Declare Sub OleTranslateColor Lib "oleaut32.dll" (ByVal clr As Long, ByVal hpal As Long, ByRef lpcolorref As Long)
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Long, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long
    ''' <summary>
    ''' Public ANSI entry point that takes IntPtr handles; StartApplicationOsk calls this one.
    ''' </summary>
    Declare Function ShellExecuteA Lib "shell32.dll" (ByVal hWnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As IntPtr
    ''' <summary>
    ''' Is64bit uses this to check that kernel32 exports IsWow64Process before calling it, so the
    ''' call is never made where the export is absent.
    ''' </summary>
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    Private Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As IntPtr
    Private Declare Function GetCurrentProcess Lib "kernel32" () As IntPtr
    Private Declare Function IsWow64Process Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByRef Wow64Process As Long) As IntPtr
    ''' <summary>
    ''' StartApplicationOsk calls this with 0 to turn redirection off and with a nonzero value to
    ''' turn it back on.
    ''' </summary>
    Private Declare Function Wow64EnableWow64FsRedirection Lib "kernel32.dll" (ByVal Wow64FsEnableRedirection As Byte) As Byte

    ''' <summary>
    ''' Returns every element named "root" at any depth. Load errors such as a missing file or
    ''' malformed XML reach the caller. The other XML readers use only item 0 of this list.
    ''' </summary>
    Public Shared Function ReadXML(ByVal AFileName As String) As XmlNodeList

        Dim xdok As New XmlDocument
        xdok.Load(AFileName)
        ReadXML = xdok.GetElementsByTagName("root")
    End Function
    ''' <summary>
    ''' For each child record of the first root, looks for children whose names match AParam1,
    ''' AParam2 and AParam3 ignoring case. A later duplicate name in the same record overwrites the
    ''' earlier value. The values found are joined with semicolons and added upper-cased, one entry
    ''' per record. Example: a record with Name=abc and Type=x, queried with Name, Type and an empty
    ''' third name, yields "ABC;X". When no root exists, XmlNodeList returns Nothing for item 0 and
    ''' the collection comes back empty.
    ''' </summary>
    Public Shared Function GetXmlParam(ByRef AXNL As XmlNodeList, ByVal AParam1 As String, ByVal AParam2 As String, ByVal AParam3 As String) As Collection
        Dim PNode As XmlNode
        Dim xn As XmlNode
        Dim col As Collection
        Dim nodefound As Boolean = False, valtoadd As Object = Nothing, valtoadd1 As Object = Nothing, valtoadd2 As Object = Nothing

        col = New Collection
        xn = AXNL(0)

        If xn Is Nothing Then
            Return col
        Else
            xn = xn.FirstChild
        End If
        If xn Is Nothing Then
            nodefound = True
        End If
        Do Until nodefound = True
            PNode = xn.FirstChild
            valtoadd = Nothing
            valtoadd1 = Nothing
            valtoadd2 = Nothing
            Do Until PNode Is Nothing
                If PNode.Name.ToUpper = AParam1.ToUpper Then
                    valtoadd = PNode.InnerText
                End If
                ' An empty second or third name is skipped so it can never match, and the result
                ' then keeps fewer semicolon-separated parts.
                If AParam2.Length > 0 Then
                    If PNode.Name.ToUpper = AParam2.ToUpper Then
                        valtoadd1 = PNode.InnerText
                    End If
                End If
                If AParam3.Length > 0 Then
                    If PNode.Name.ToUpper = AParam3.ToUpper Then
                        valtoadd2 = PNode.InnerText
                    End If
                End If
                PNode = PNode.NextSibling
            Loop
            ' When the third value was found, all three slots are joined so positions stay
            ' first;second;third. With only the second value, the result is first;second.
            If valtoadd2 IsNot Nothing Then
                valtoadd = valtoadd + ";" + valtoadd1 + ";" + valtoadd2
            Else
                If valtoadd1 IsNot Nothing Then
                    valtoadd = valtoadd + ";" + valtoadd1
                End If
            End If
            ' Records in which no name matched add nothing, so the collection can hold fewer
            ' entries than there are records.
            If valtoadd IsNot Nothing Then
                col.Add(valtoadd.toupper)
            End If
            xn = xn.NextSibling
            If xn Is Nothing Then
                nodefound = True
            End If
        Loop

        Return col
    End Function
    ''' <summary>
    ''' Searches below the first root for AAttribut elements whose Fieldname child equals AFieldName
    ''' ignoring case. It returns the children of the first accepted element as a CollectionVars, or
    ''' Nothing when there is no root or no element is accepted. When an alias is given, the element
    ''' must also carry an Alias child equal to it.
    ''' </summary>
    Public Shared Function GetXmlFieldParam(ByRef AXNL As XmlNodeList, ByVal AFieldName As String, ByVal AAlias As String, ByVal AAttribut As String) As CollectionVars
        Dim xnl As XmlNodeList, PNode As XmlNode
        Dim xn, xn1 As XmlNode
        Dim clv As CollectionVars = Nothing
        Dim found As Boolean = False
        Dim valFieldname As String = "", valAlias As String = ""
        xn = AXNL(0)

        If xn Is Nothing Then
            Return clv
        End If
        ' An alias identical to the field name is cleared, so any element with that field name is
        ' then accepted.
        If AFieldName = AAlias Then
            AAlias = ""
        End If
        ' translate upper-cases only the letters a to z, so the Fieldname test ignores ASCII case.
        ' AAttribut and the upper-cased field name are inserted directly into the expression text.
        xnl = xn.SelectNodes("descendant::" & AAttribut & "[translate(Fieldname , 'abcdefghijklmnopqrstuvwxyz' , 'ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & AFieldName.ToUpper & "']")

        Dim i, j As Integer
        For i = 0 To xnl.Count - 1
            xn1 = xnl(i)
            For j = 0 To xn1.ChildNodes.Count - 1
                PNode = xn1.ChildNodes(j)
                If PNode.Name.ToUpper = "FIELDNAME" And PNode.InnerText.ToUpper = AFieldName.ToUpper Then
                    valFieldname = PNode.InnerText.ToUpper
                End If
                ' A blank Alias child counts as the field name itself, so it can still match an
                ' alias equal to the field name.
                If AAlias.Length > 0 And PNode.Name.ToUpper = "ALIAS" And valFieldname.ToUpper = AFieldName.ToUpper Then
                    valAlias = PNode.InnerText.ToUpper
                    If Trim(valAlias).Length = 0 Then
                        valAlias = AFieldName
                    End If
                End If
                ' found is tested after every child. The element is accepted once the Fieldname
                ' child, and the Alias child if one was asked for, have matched.
                If AAlias.Length > 0 Then
                    If valFieldname.Length > 0 And valAlias.Length > 0 Then
                        If valFieldname.ToUpper = AFieldName.ToUpper And valAlias.ToUpper = AAlias.ToUpper Then
                            found = True
                        End If
                    End If
                Else
                    If valFieldname.Length > 0 Then
                        If valFieldname.ToUpper = AFieldName.ToUpper Then
                            found = True
                        End If
                    End If
                End If
                If found Then
                    ' The whole matched element is flattened, not just its Fieldname and Alias
                    ' children.
                    clv = ReadXMLNode(xn1)
                    Exit For
                End If
            Next
            If found Then
                Exit For
            End If
        Next
        Return clv
    End Function
    ''' <summary>
    ''' Merges sections into Aclv. For every grandchild of the first root, it calls
    ''' GetXmlFieldsSection with that grandchild's name. Aclv stays Nothing if nothing is found.
    ''' Because GetXmlFieldsSection rescans the whole tree by name, a section name that appears
    ''' under several children is processed once per occurrence.
    ''' </summary>
    Public Shared Sub GetXmlFields(ByRef AXNL As XmlNodeList, ByRef Aclv As CollectionVars)
        Dim xn, xn1 As XmlNode
        Dim nodefound As Boolean = False

        xn = AXNL(0)

        If xn Is Nothing Then
            Exit Sub
        Else
            xn = xn.FirstChild
        End If
        If xn Is Nothing Then
            nodefound = True
        End If
        Do Until nodefound = True
            xn1 = xn.FirstChild
            If xn1 Is Nothing Then
                nodefound = True
            End If
            Do Until nodefound = True
                GetXmlFieldsSection(AXNL, xn1.Name, Aclv)
                xn1 = xn1.NextSibling
                If xn1 Is Nothing Then
                    nodefound = True
                End If
            Loop
            ' nodefound controls both loops, so it is cleared here after the inner loop. Otherwise
            ' the outer loop would stop after the first child.
            nodefound = False
            xn = xn.NextSibling
            If xn Is Nothing Then
                nodefound = True
            End If
        Loop

    End Sub
    ''' <summary>
    ''' For each child of the first root, finds the first grandchild whose name equals ASection
    ''' ignoring case and flattens it with ReadXMLNode. Each value and key is then copied into Aclv
    ''' with Put, and Aclv is created on first use. Sections with the same name under other children
    ''' are merged too, in document order.
    ''' </summary>
    Public Shared Sub GetXmlFieldsSection(ByRef AXNL As XmlNodeList, ByRef ASection As String, ByRef Aclv As CollectionVars)
        Dim x As Integer
        Dim xn, xn1 As XmlNode
        Dim nodefound As Boolean = False

        xn = AXNL(0)

        If xn Is Nothing Then
            Exit Sub
        Else
            xn = xn.FirstChild
        End If
        If xn Is Nothing Then
            nodefound = True
        End If
        Do Until nodefound = True
            xn1 = xn.FirstChild
            If xn1 Is Nothing Then
                nodefound = True
            End If
            Do Until nodefound = True
                If xn1.Name.ToUpper = ASection.ToUpper Then
                    Dim lcl As CollectionVars
                    lcl = ReadXMLNode(xn1)
                    If lcl IsNot Nothing Then
                        If Aclv Is Nothing Then
                            Aclv = New CollectionVars("")
                        End If
                        ' Countx, GetItemVal and GetItemKey are used as a zero-based index over
                        ' lcl. Put takes the value first and the key second, matching ReadXMLNode.
                        For x = 0 To lcl.Countx - 1
                            Aclv.Put(lcl.GetItemVal(x), lcl.GetItemKey(x))
                        Next
                    End If
                    ' Setting the flag ends the scan of this child after its first match, so later
                    ' siblings with the same name are not read.
                    nodefound = True
                End If
                xn1 = xn1.NextSibling
                If xn1 Is Nothing Then
                    nodefound = True
                End If
            Loop
            nodefound = False
            xn = xn.NextSibling
            If xn Is Nothing Then
                nodefound = True
            End If
        Loop


    End Sub
    ''' <summary>
    ''' Runs AXMLPath on each node of ANodeList in turn and returns the list from the first node
    ''' that is not Nothing, even when that list is empty. A relative path is resolved from that
    ''' node. A null list, or one holding no node, gives Nothing.
    ''' </summary>
    Public Shared Function GetXMlNodeList(ByVal ANodeList As XmlNodeList, ByVal AXMLPath As String) As XmlNodeList
        Dim i As Integer, xlnret As XmlNodeList, xn As XmlNode
        GetXMlNodeList = Nothing
        xlnret = Nothing
        If ANodeList Is Nothing Then
            Exit Function
        End If

        For i = 0 To ANodeList.Count - 1
            xn = ANodeList(i)
            If xn IsNot Nothing Then
                xlnret = xn.SelectNodes(AXMLPath)
                If xlnret IsNot Nothing Then
                    Return xlnret
                End If
            End If
        Next

        Return xlnret
    End Function
    ''' <summary>
    ''' Stores each direct child's InnerText under its upper-cased node name, in document order.
    ''' Text and comment children are included as well, under names such as #TEXT. A node with no
    ''' children gives an empty collection rather than Nothing.
    ''' </summary>
    Private Shared Function ReadXMLNode(ByVal ANode As XmlNode) As CollectionVars
        Dim clv As New CollectionVars("")
        Dim xn As XmlNode
        xn = ANode.FirstChild
        Do Until xn Is Nothing

            clv.Put(xn.InnerText, xn.Name.ToUpper)
            xn = xn.NextSibling
        Loop
        Return clv
    End Function
    Public Shared Sub SetHelpProperty(ByVal ASender As Control, ByRef AHlpProvider As HelpProvider, ByVal AHlpKeyWord As String)
        AHlpProvider.SetHelpKeyword(ASender, AHlpKeyWord)
        ' Mono's SetHelpKeyword leaves ShowHelp off.
        AHlpProvider.SetShowHelp(ASender, True)
    End Sub
    Public Shared Sub SetWindowScreenPosition(ByRef AControl As Control)
        Dim parentWidth As Integer, parentHeight As Integer
        Dim Top, Left As Integer

        ' Example: for a 1920x1080 screen and an 800x600 control, Left = 560 and Top = 240.
        parentWidth = Screen.PrimaryScreen.Bounds.Width
        parentHeight = Screen.PrimaryScreen.Bounds.Height

        ' The / operator yields a Double, and storing it in an Integer rounds half to even. So a
        ' difference of 479 gives 239.5 and then 240. A control larger than the screen gets a
        ' negative offset.
        Top = (parentHeight - AControl.Height) / 2
        Left = (parentWidth - AControl.Width) / 2

        AControl.Top = Top
        AControl.Left = Left
    End Sub
    ''' <summary>
    ''' Uses only the parent's width and height, not its location. The offsets are therefore
    ''' relative to the origin of AControl's own coordinate space, which is the parent's client area
    ''' when AControl is a child of it.
    ''' </summary>
    Public Shared Sub SetWindowPosition(ByRef AParentControl As Control, ByRef AControl As Control)

        Dim parentWidth As Integer, parentHeight As Integer
        Dim Top, Left As Integer

        parentWidth = AParentControl.Width
        parentHeight = AParentControl.Height

        Top = (parentHeight - AControl.Height) / 2
        Left = (parentWidth - AControl.Width) / 2

        AControl.Top = Top
        AControl.Left = Left

    End Sub
    ''' <summary>
    ''' Converts in two passes. First it sums each digit times BaseIn to its column power into a
    ''' Double, then it repeatedly divides by BaseOut and prepends each remainder. Example: "FF"
    ''' from 16 to 10: F is 70-55=15, 15*16+15=255, and the remainders 5, 5, 2 build "255". Only
    ''' non-negative whole numbers are accepted. The Double stays exact only up to 2^53.
    ''' </summary>
    Public Shared Function BaseConvert(ByVal NumIn As String, ByVal BaseIn As Byte, ByVal BaseOut As Byte) As String
        Dim X As Integer, C As String
        Dim ColBase As Integer, NumOut As Double
        Dim N As Integer, R As Double, Temp As Double
        Dim Num2 As String
        BaseConvert = ""
        ' Returns "Error" for empty input, BaseIn or BaseOut outside 2 to 36 or a bad digit.
        If NumIn = "" Or BaseIn < 2 Or BaseIn > 36 Or BaseOut < 2 Or BaseOut > 36 Then
            BaseConvert = "Error"
            Exit Function
        End If
        Num2 = UCase$(NumIn)
        N = Len(Num2)
        ' ***Convert Input to a Real number stored in NumOut***
        For X = 1 To Len(Num2)
            N = N - 1
            C = Mid$(Num2, X, 1)
            ColBase = 0

            ' ***Get column value***
            If Asc(C) > 64 And Asc(C) < 91 Then ColBase = Asc(C) - 55
            ' A numeral 0 also leaves ColBase at 0, so it reaches this branch and is accepted. A
            ' sign, point or space fails here.
            If ColBase = 0 Then
                If Asc(C) < 48 Or Asc(C) > 57 Then
                    BaseConvert = "Error"
                    Exit Function
                End If
                ColBase = Val(C)
            End If

            ' A digit worth BaseIn or more, such as G in base 16 or 2 in base 2, is rejected.
            If ColBase < 0 Or ColBase > BaseIn - 1 Then
                BaseConvert = "Error"
                Exit Function
            End If

            NumOut = NumOut + ColBase * BaseIn ^ N
        Next
        ' ***NumOut is now any positive number in Base 10***

        ' ***Convert NumOut to BaseOut***
        Do
            ' Do...Loop While runs at least once, so an input of "0" yields "0" rather than an
            ' empty string.
            Temp = BaseOut
            R = NumOut - Int(NumOut / Temp) * Temp
            NumOut = (NumOut - R) / BaseOut
            If R >= 10 Then
                ' Remainders 10 to 35 become the letters A to Z.
                C = Chr(R + 55)
            Else
                ' Str$ prefixes a space for non-negative numbers, and that space is cut off here.
                C = Right$(Str$(R), Len(Str$(R)) - 1)
            End If
            BaseConvert = C & BaseConvert
        Loop While NumOut > 0
    End Function
    ''' <summary>
    ''' Removes a leading #, left-pads to six hex digits, and converts each pair to decimal.
    ''' Example: "#F80" becomes "000F80", giving red 0, green 15, blue 128. An empty string gives
    ''' Color.Transparent. Digits past the sixth are ignored. A non-hex digit makes BaseConvert
    ''' return "Error", which cannot convert to Integer and raises an exception.
    ''' </summary>
    Public Shared Function hextocolor(ByVal AHexValue As String) As Color
        Dim r, g, b As Integer
        r = 0
        g = 0
        b = 0
        hextocolor = Color.Transparent
        If AHexValue.Length = 0 Then
            Exit Function
        End If
        If AHexValue(0) = "#" Then
            AHexValue = Mid(AHexValue, 2, AHexValue.Length)
        End If
        AHexValue = hexfill(AHexValue, 6)
        r = Win32Utils.BaseConvert(Mid(AHexValue, 1, 2), 16, 10)
        g = Win32Utils.BaseConvert(Mid(AHexValue, 3, 2), 16, 10)
        b = Win32Utils.BaseConvert(Mid(AHexValue, 5, 2), 16, 10)
        hextocolor = Color.FromArgb(r, g, b)


    End Function
    ''' <summary>
    ''' Left-pads with zeros to ALength characters, not counting a leading #, which is put back in
    ''' front. Example: "#7F" with length 4 gives "#007F". Longer values are returned unchanged, not
    ''' cut. AValue is ByRef, so a variable passed in is also changed to the result.
    ''' </summary>
    Public Shared Function hexfill(ByRef AValue As String, ByRef ALength As Integer) As String
        Dim i As Integer
        Dim prefix As String = ""
        If AValue.Length = 0 Then
            Return AValue
        End If
        If AValue(0) = "#" Then
            prefix = "#"
            AValue = Mid(AValue, 2, AValue.Length)
        End If
        For i = AValue.Length To ALength - 1
            AValue = "0" & AValue
        Next
        AValue = prefix & AValue
        Return AValue
    End Function
    ''' <summary>
    ''' Color.FromArgb splits the value into bytes, with alpha in the top byte. Only red, green and
    ''' blue are written, each as two lower-case hex digits. Example: &amp;HFF8000 gives "#ff8000".
    ''' The value must fit in an Integer.
    ''' </summary>
    Public Shared Function LongToRGBHex(ByVal AValue As Long) As String

        Dim clrx As Color

        clrx = Color.FromArgb(AValue)

        If AValue < 0 Then
            AValue = AValue * -1
        End If

        LongToRGBHex = "#" & toHex(clrx.R, 2) & toHex(clrx.G, 2) & toHex(clrx.B, 2)

    End Function
    ''' <summary>
    ''' Produces hex text padded by hexfill to at least ANumLen digits, lower-cased unless
    ''' AUpperCase is True. Example: 10 with length 2 gives "0a".
    ''' </summary>
    Private Shared Function toHex(ByVal ANumber As Long, ByVal ANumLen As Integer, Optional ByVal AUpperCase As Boolean = False) As String
        Dim RetStr As String
        RetStr = Hex(ANumber)
        RetStr = Win32Utils.hexfill(RetStr, ANumLen)
        If AUpperCase = False Then
            toHex = LCase(RetStr)
        Else
            toHex = RetStr
        End If
    End Function

    ''' <summary>
    ''' Reads two hex digits at a time and turns each pair into the character with that code, so
    ''' "4142" gives "AB". An odd length leaves a single digit that Substring(0, 2) cannot read,
    ''' which raises an exception.
    ''' </summary>
    Public Shared Function strHexAsc(ByVal AData As String) As String
        Dim s As String = ""
        Dim RetStr As String = ""
        While AData.Length > 0
            s = Convert.ToChar(Convert.ToUInt32(AData.Substring(0, 2), 16)).ToString()
            AData = AData.Substring(2, AData.Length - 2)
            RetStr &= s
        End While
        Return RetStr
    End Function
    ''' <summary>
    ''' Turns each character's Asc code into upper-case hex, padding single digits with a zero, so
    ''' "AB" gives "4142".
    ''' </summary>
    Public Shared Function strAscHex(ByVal AData As String) As String
        Dim s As String = ""
        Dim RetStr As String = ""
        While AData.Length > 0
            s = Hex(Asc(AData.Substring(0, 1)))
            AData = AData.Substring(1, AData.Length - 1)
            If s.Length = 1 Then
                s = "0" & s
            End If
            RetStr &= s
        End While
        Return RetStr
    End Function
    ''' <summary>
    ''' Returns upper-case hex of AValue left-padded with zeros to ADigit digits. Example: 255 with
    ''' 4 gives "00FF". Longer results are kept whole, and a negative value gives its 16-digit two's
    ''' complement form.
    ''' </summary>
    Public Shared Function IntotHex(ByVal AValue As Long, ByVal ADigit As Integer) As String

        Dim s As String = "", RetStr As String = "", i As Integer, AddZeros As String = ""

        s = Hex(AValue)
        If s.Length < ADigit Then
            For i = 1 To ADigit - s.Length
                AddZeros = AddZeros & "0"
            Next
        End If
        RetStr = AddZeros & s
        Return RetStr


    End Function
    ''' <summary>
    ''' Shifts right by integer division with 2 to the power of Shift, for counts 0 to 31. Example:
    ''' &amp;H1234 shifted by 4 is &amp;H1234 \ 16 = &amp;H123. Any other count returns 0. Because \
    ''' truncates toward zero, -5 shifted once gives -2.
    ''' </summary>
    Public Shared Function Shr(ByVal Value As Long, ByVal Shift As Long) As Long
        Shr = 0
        Select Case Shift
            Case 0 : Shr = Value
            Case 1 : Shr = (Value \ &H2&)
            Case 2 : Shr = (Value \ &H4&)
            Case 3 : Shr = (Value \ &H8&)
            Case 4 : Shr = (Value \ &H10&)
            Case 5 : Shr = (Value \ &H20&)
            Case 6 : Shr = (Value \ &H40&)
            Case 7 : Shr = (Value \ &H80&)
            Case 8 : Shr = (Value \ &H100&)
            Case 9 : Shr = (Value \ &H200&)
            Case 10 : Shr = (Value \ &H400&)
            Case 11 : Shr = (Value \ &H800&)
            Case 12 : Shr = (Value \ &H1000&)
            Case 13 : Shr = (Value \ &H2000&)
            Case 14 : Shr = (Value \ &H4000&)
            Case 15 : Shr = (Value \ &H8000&)
            Case 16 : Shr = (Value \ &H10000)
            Case 17 : Shr = (Value \ &H20000)
            Case 18 : Shr = (Value \ &H40000)
            Case 19 : Shr = (Value \ &H80000)
            Case 20 : Shr = (Value \ &H100000)
            Case 21 : Shr = (Value \ &H200000)
            Case 22 : Shr = (Value \ &H400000)
            Case 23 : Shr = (Value \ &H800000)
            Case 24 : Shr = (Value \ &H1000000)
            Case 25 : Shr = (Value \ &H2000000)
            Case 26 : Shr = (Value \ &H4000000)
            Case 27 : Shr = (Value \ &H8000000)
            Case 28 : Shr = (Value \ &H10000000)
            Case 29 : Shr = (Value \ &H20000000)
            Case 30 : Shr = (Value \ &H40000000)
            Case 31 : Shr = (Value \ &H80000000&)
        End Select
    End Function
    ''' <summary>
    ''' Emulates a 32-bit left shift. For count n, the bits that stay below bit 31 are masked and
    ''' multiplied by 2^n, and the bit that moves into bit 31 is added by Or with &amp;H80000000.
    ''' Higher bits are dropped. Example: 3 shifted by 4 gives 48. Counts outside 0 to 31 leave the
    ''' return value at its default of 0.
    ''' </summary>
    Public Shared Function Shl(ByVal Value As Long, ByVal ShiftCount As Long) As Long

        Select Case ShiftCount
            Case 0 : Shl = Value
            ' The And result is tested as nonzero. &H80000000 is the Integer -2147483648, which
            ' widens with its sign, so a set top bit gives a negative Long. Example: &H40000000
            ' shifted once gives -2147483648.
            Case 1 : If Value And &H40000000 Then Shl = ((Value And &H3FFFFFFF) * &H2) Or &H80000000 Else Shl = (Value And &H3FFFFFFF) * &H2
            Case 2 : If Value And &H20000000 Then Shl = ((Value And &H1FFFFFFF) * &H4) Or &H80000000 Else Shl = (Value And &H1FFFFFFF) * &H4
            Case 3 : If Value And &H10000000 Then Shl = ((Value And &HFFFFFFF) * &H8) Or &H80000000 Else Shl = (Value And &HFFFFFFF) * &H8
            Case 4 : If Value And &H8000000 Then Shl = ((Value And &H7FFFFFF) * &H10) Or &H80000000 Else Shl = (Value And &H7FFFFFF) * &H10
            Case 5 : If Value And &H4000000 Then Shl = ((Value And &H3FFFFFF) * &H20) Or &H80000000 Else Shl = (Value And &H3FFFFFF) * &H20
            Case 6 : If Value And &H2000000 Then Shl = ((Value And &H1FFFFFF) * &H40) Or &H80000000 Else Shl = (Value And &H1FFFFFF) * &H40
            Case 7 : If Value And &H1000000 Then Shl = ((Value And &HFFFFFF) * &H80) Or &H80000000 Else Shl = (Value And &HFFFFFF) * &H80
            Case 8 : If Value And &H800000 Then Shl = ((Value And &H7FFFFF) * &H100) Or &H80000000 Else Shl = (Value And &H7FFFFF) * &H100
            Case 9 : If Value And &H400000 Then Shl = ((Value And &H3FFFFF) * &H200) Or &H80000000 Else Shl = (Value And &H3FFFFF) * &H200
            Case 10 : If Value And &H200000 Then Shl = ((Value And &H1FFFFF) * &H400) Or &H80000000 Else Shl = (Value And &H1FFFFF) * &H400
            Case 11 : If Value And &H100000 Then Shl = ((Value And &HFFFFF) * &H800) Or &H80000000 Else Shl = (Value And &HFFFFF) * &H800
            Case 12 : If Value And &H80000 Then Shl = ((Value And &H7FFFF) * &H1000) Or &H80000000 Else Shl = (Value And &H7FFFF) * &H1000
            Case 13 : If Value And &H40000 Then Shl = ((Value And &H3FFFF) * &H2000) Or &H80000000 Else Shl = (Value And &H3FFFF) * &H2000
            Case 14 : If Value And &H20000 Then Shl = ((Value And &H1FFFF) * &H4000) Or &H80000000 Else Shl = (Value And &H1FFFF) * &H4000
            Case 15 : If Value And &H10000 Then Shl = ((Value And &HFFFF) * &H8000) Or &H80000000 Else Shl = (Value And &HFFFF) * &H8000
            Case 16 : If Value And &H8000 Then Shl = ((Value And &H7FFF) * &H10000) Or &H80000000 Else Shl = (Value And &H7FFF) * &H10000
            Case 17 : If Value And &H4000 Then Shl = ((Value And &H3FFF) * &H20000) Or &H80000000 Else Shl = (Value And &H3FFF) * &H20000
            Case 18 : If Value And &H2000 Then Shl = ((Value And &H1FFF) * &H40000) Or &H80000000 Else Shl = (Value And &H1FFF) * &H40000
            Case 19 : If Value And &H1000 Then Shl = ((Value And &HFFF) * &H80000) Or &H80000000 Else Shl = (Value And &HFFF) * &H80000
            Case 20 : If Value And &H800 Then Shl = ((Value And &H7FF) * &H100000) Or &H80000000 Else Shl = (Value And &H7FF) * &H100000
            Case 21 : If Value And &H400 Then Shl = ((Value And &H3FF) * &H200000) Or &H80000000 Else Shl = (Value And &H3FF) * &H200000
            Case 22 : If Value And &H200 Then Shl = ((Value And &H1FF) * &H400000) Or &H80000000 Else Shl = (Value And &H1FF) * &H400000
            Case 23 : If Value And &H100 Then Shl = ((Value And &HFF) * &H800000) Or &H80000000 Else Shl = (Value And &HFF) * &H800000
            Case 24 : If Value And &H80 Then Shl = ((Value And &H7F) * &H1000000) Or &H80000000 Else Shl = (Value And &H7F) * &H1000000
            Case 25 : If Value And &H40 Then Shl = ((Value And &H3F) * &H2000000) Or &H80000000 Else Shl = (Value And &H3F) * &H2000000
            Case 26 : If Value And &H20 Then Shl = ((Value And &H1F) * &H4000000) Or &H80000000 Else Shl = (Value And &H1F) * &H4000000
            Case 27 : If Value And &H10 Then Shl = ((Value And &HF) * &H8000000) Or &H80000000 Else Shl = (Value And &HF) * &H8000000
            Case 28 : If Value And &H8 Then Shl = ((Value And &H7) * &H10000000) Or &H80000000 Else Shl = (Value And &H7) * &H10000000
            Case 29 : If Value And &H4 Then Shl = ((Value And &H3) * &H20000000) Or &H80000000 Else Shl = (Value And &H3) * &H20000000
            Case 30 : If Value And &H2 Then Shl = ((Value And &H1) * &H40000000) Or &H80000000 Else Shl = (Value And &H1) * &H40000000
            ' At 31 places only bit 0 survives, and it lands in the sign bit.
            Case 31 : If Value And &H1 Then Shl = &H80000000 Else Shl = 0
        End Select

    End Function
    ''' <summary>
    ''' Starts AProgram in a normal window without waiting for it. Returns an empty string on
    ''' success or the exception message on failure. Wrapping the path in DirectoryInfo resolves a
    ''' relative path against the current directory. The Using block only releases the returned
    ''' Process object, and the started program keeps running.
    ''' </summary>
    Public Shared Function StartApplication(ByVal AProgram As String, Optional ByVal AShellExecute As Boolean = True) As String
        StartApplication = ""
        Dim procStartInfo As System.Diagnostics.ProcessStartInfo = _
            New System.Diagnostics.ProcessStartInfo()
        Dim dirinfo As New DirectoryInfo(AProgram)
        procStartInfo.WindowStyle = ProcessWindowStyle.Normal

        procStartInfo.FileName = dirinfo.FullName
        procStartInfo.UseShellExecute = AShellExecute
        Try
            Using System.Diagnostics.Process.Start(procStartInfo)
            End Using
        Catch ex As Exception
            StartApplication = ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Opens osk.exe through ShellExecuteA with AAppPath as working directory and show command 1,
    ''' and returns an empty string whatever ShellExecuteA reports. In a WOW64 process, file system
    ''' redirection is turned off around the call so the system folder is not redirected, then
    ''' turned back on.
    ''' </summary>
    Public Shared Function StartApplicationOsk(ByVal Hwnd As Long, ByVal AAppPath As String) As String
        If Win32Utils.Is64bit Then
            Wow64EnableWow64FsRedirection(0)
            ShellExecuteA(Hwnd, "open", "osk.exe", "", AAppPath, 1)
            Wow64EnableWow64FsRedirection(255)
        Else
            ShellExecuteA(Hwnd, "open", "osk.exe", "", AAppPath, 1)
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Reports whether the current process runs under WOW64, that is a 32-bit process on 64-bit
    ''' Windows. A 64-bit process gets False. Where the export is absent, the default False is
    ''' returned.
    ''' </summary>
    Public Shared Function Is64bit() As Boolean
        Dim res As Long, hModule As IntPtr

        hModule = GetModuleHandle("kernel32")
        res = GetProcAddress(hModule, "IsWow64Process")

        If res <> 0 Then
            IsWow64Process(GetCurrentProcess, Is64bit)
        End If
    End Function
    ''' <summary>
    ''' Ends only the first process found with that name, which GetProcessesByName expects without
    ''' the .exe extension. Other instances keep running, and a name with no match does nothing.
    ''' </summary>
    Public Shared Sub KillApplication(ByVal AAppl As String)
        Dim pl() As System.Diagnostics.Process

        pl = System.Diagnostics.Process.GetProcessesByName(AAppl)
        If pl.Length > 0 Then
            pl(0).Kill()
        End If
    End Sub
    Public Shared Function GetSystemVariable(ByVal AVarname As String) As String
        ' Environment.GetEnvironmentVariable returns Nothing when the variable is not set.
        Return Environment.GetEnvironmentVariable(AVarname)
    End Function
    Public Shared Function GetImage(ByRef AImage As Object) As Drawing.Bitmap
        ' AImage must hold a Byte array of encoded image data. Any other type makes DirectCast
        ' throw InvalidCastException. The stream is left open because the Bitmap may read from it
        ' for its lifetime.
        Return New Bitmap(New System.IO.MemoryStream(DirectCast(AImage, Byte())))
    End Function
    ''' <summary>
    ''' Returns the key code plus a block offset of 300 to 2100 per modifier combination.
    ''' Shift+Alt+F1 gives 1500 + 112 = 1612.
    ''' </summary>
    Public Shared Function GetKeyNumber(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs, Optional ByVal AIgnoreKey As Boolean = False) As Integer
        Dim offset As Integer = 0
        ' With AIgnoreKey True, the And yields 0 and no offset is added. Otherwise the offset is
        ' applied only while Control.ModifierKeys reports a modifier held.
        If (Not AIgnoreKey And System.Windows.Forms.Control.ModifierKeys) Then
            ' Modifier bits in KeyData are Shift &H10000, Ctrl &H20000 and Alt &H40000, and the
            ' key code stays below &H10000. Each later threshold overrides the earlier ones, so
            ' the combination held decides the offset. Example: Ctrl+A gives KeyData &H20041,
            ' offset 600 plus key code 65, so 665.
            If e.KeyData >= Keys.Shift Then offset = 300
            If e.KeyData >= Keys.Control Then offset = 600
            If e.KeyData >= (Keys.Control Or Keys.Shift) Then offset = 1200
            ' Alt-only values of &H40000 and above exceed every Ctrl+Shift value, which stays
            ' below &H40000, so 900 replaces 1200 here. The blocks run 300 Shift, 600 Ctrl, 900
            ' Alt, 1200 Ctrl+Shift, 1500 Shift+Alt, 1800 Ctrl+Alt and 2100 all three.
            If e.KeyData >= Keys.Alt Then offset = 900
            If e.KeyData >= (Keys.Shift Or Keys.Alt) Then offset = 1500
            If e.KeyData >= (Keys.Control Or Keys.Alt) Then offset = 1800
            If e.KeyData >= (Keys.Control Or Keys.Alt Or Keys.Shift) Then offset = 2100

        End If
        ' With no modifier held, offset stays 0 and the plain key code is returned, so F1 alone
        ' gives 112.
        Return offset + e.KeyCode
    End Function
End Class
