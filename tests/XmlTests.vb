''' <summary>
''' Checks the XML readers of Win32Utils on documents written to temp files: joined record values,
''' field lookup by name and alias, merging of settings sections into CollectionVars, and XPath
''' selection.
''' </summary>
Public Class XmlTests
    Private Shared Function ReadText(ByVal AXml As String) As XmlNodeList
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllText(fileName, AXml)
        ReadText = Win32Utils.ReadXML(fileName)
        File.Delete(fileName)
    End Function

    Private Shared Function Pairs(ByVal Aclv As CollectionVars) As String
        Dim i As Integer, s As String = ""
        For i = 0 To Aclv.Countx - 1
            s &= Aclv.GetItemKey(i) & "=" & Aclv.GetItemVal(i) & " "
        Next
        Return Trim(s)
    End Function

    Private Const Fields As String = "<root><fields>" &
        "<field><Fieldname>Price</Fieldname><Alias>cost</Alias><Width>10</Width></field>" &
        "<field><Fieldname>Price</Fieldname><Alias>net</Alias><Width>20</Width></field>" &
        "</fields></root>"

    Private Const Settings As String = "<root>" &
        "<group1><db><Server>a</Server><Port>1</Port></db><ui><Color>red</Color></ui><db><Port>9</Port></db></group1>" &
        "<group2><db><Port>2</Port></db></group2>" &
        "</root>"

    <Fact>
    Public Sub GetXmlParamJoinsNamedElementsOfEachRecord()
        Dim col As Collection
        col = Win32Utils.GetXmlParam(ReadText("<root><record><Name>abc</Name><Code>x</Code><Kind>k</Kind></record><record><Other>1</Other></record><record><Name>d</Name></record></root>"), "name", "code", "")
        ' Names match regardless of case, values are upper-cased and joined by ;, and a record
        ' with none of the names is skipped.
        Assert.Equal(2, col.Count)
        Assert.Equal("ABC;X", col(1))
        Assert.Equal("D", col(2))
        col = Win32Utils.GetXmlParam(ReadText("<root><record><Name>abc</Name><Code>x</Code><Kind>k</Kind></record></root>"), "name", "code", "kind")
        Assert.Equal("ABC;X;K", col(1))
    End Sub

    <Fact>
    Public Sub GetXmlParamGivesEmptyCollectionWithoutRoot()
        ' A top element named Root instead of root yields an empty collection.
        Assert.Equal(0, Win32Utils.GetXmlParam(ReadText("<Root><record><Name>abc</Name></record></Root>"), "name", "", "").Count)
    End Sub

    <Fact>
    Public Sub GetXmlFieldParamFindsFieldByNameAndAlias()
        Dim clv As CollectionVars
        clv = Win32Utils.GetXmlFieldParam(ReadText(Fields), "price", "NET", "field")
        ' Keys come back upper-cased and values unchanged, in element order, from the field whose
        ' name and alias both match without regard to case.
        Assert.Equal("FIELDNAME=Price ALIAS=net WIDTH=20", Pairs(clv))
    End Sub

    <Fact>
    Public Sub GetXmlFieldParamTreatsAliasEqualToNameAsNone()
        ' An alias equal to the name counts as none, so the first Price field, cost, is chosen.
        Assert.Equal("FIELDNAME=Price ALIAS=cost WIDTH=10", Pairs(Win32Utils.GetXmlFieldParam(ReadText(Fields), "Price", "Price", "field")))
        Assert.Null(Win32Utils.GetXmlFieldParam(ReadText(Fields), "Price", "gross", "field"))
        Assert.Null(Win32Utils.GetXmlFieldParam(ReadText(Fields), "Amount", "", "field"))
    End Sub

    <Fact>
    Public Sub GetXmlFieldsMergesEverySectionOfEveryGroup()
        Dim clv As CollectionVars = Nothing
        Win32Utils.GetXmlFields(ReadText(Settings), clv)
        ' PORT is set to 1, then 9, then 2 from group2; each later value replaces the earlier in
        ' place, so PORT keeps its second position.
        Assert.Equal("SERVER=a PORT=2 COLOR=red", Pairs(clv))
    End Sub

    <Fact>
    Public Sub GetXmlFieldsSectionMergesFirstMatchOfEachGroup()
        Dim clv As CollectionVars = Nothing
        Win32Utils.GetXmlFieldsSection(ReadText(Settings), "UI", clv)
        Assert.Equal("COLOR=red", Pairs(clv))
        ' Reset so the Null check below reflects only the log lookup, which matches no section and
        ' leaves clv Nothing.
        clv = Nothing
        Win32Utils.GetXmlFieldsSection(ReadText(Settings), "log", clv)
        Assert.Null(clv)
    End Sub

    <Fact>
    Public Sub GetXMlNodeListSelectsByXPath()
        Dim xnl As XmlNodeList
        ' The path starts at fields, the child of root, and only the net field's Width matches.
        xnl = Win32Utils.GetXMlNodeList(ReadText(Fields), "fields/field[Alias='net']/Width")
        Assert.Equal(1, xnl.Count)
        Assert.Equal("20", xnl(0).InnerText)
        Assert.Null(Win32Utils.GetXMlNodeList(Nothing, "fields"))
    End Sub
End Class
