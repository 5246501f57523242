Imports System.IO
Imports System.Xml.Serialization
Imports Pelviza.Collections
Imports Pelviza.ComponentModel
Imports Pelviza.DNN
Imports Pelviza.DNN.Configuration

''' <summary>
''' Tests the shared library one piece at a time: a string encryption round trip, XML
''' deserialization of configuration nodes, an XML round trip of a SerializableList holding a
''' derived type, longest-prefix lookup in RadixTree, and the literal prefix VariableStrategy takes
''' from a regex mapping. Every test builds its own inputs, so the tests share no state and need no
''' call order.
''' </summary>
Public Class SharedLibraryTests

    <Fact>
    Public Sub EncryptionHelper_RoundTrips()
        Dim encrypted As String = EncryptionHelper.EncryptString("secret text")
        ' The ciphertext must differ from the input, and decrypting it must give the original text
        ' back.
        Assert.NotEqual("secret text", encrypted)
        Assert.Equal("secret text", EncryptionHelper.DecryptString(encrypted))
    End Sub

    <Fact>
    Public Sub ConfigurationNodes_Deserialize()
        Dim xml As String = "<configuration><nodes configfile=""web.config"">" &
            "<node path=""/a"" action=""update"" key=""k1"" collision=""overwrite""><add name=""x"" /></node>" &
            "<node path=""/b"" action=""remove"" key=""k2"" collision=""ignore""><x /><y /></node></nodes>" &
            "<nodes><node path=""/c"" action=""add"" key=""k3"" collision=""save""><z /></node></nodes></configuration>"
        ' The two nodes elements become a two-entry array, and the second has no configfile
        ' attribute, so that value stays Nothing.
        Dim config = DirectCast(New XmlSerializer(GetType(configuration)).Deserialize(New StringReader(xml)), configuration)
        Assert.Equal(2, config.nodes.Length)
        Assert.Equal("web.config", config.nodes(0).configfile)
        Assert.Null(config.nodes(1).configfile)
        Dim first = config.nodes(0).node
        ' Child elements with no mapped member land in Any, so the first node's add element
        ' appears there under its own element name.
        Assert.Equal({"/a", "update", "k1", "overwrite", "add"}, {first(0).path, first(0).action, first(0).key, first(0).collision, first(0).Any(0).Name})
        Assert.Equal("x", first(0).Any(0).GetAttribute("name"))
        Assert.Equal({"/b", "remove", "k2", "ignore", "x", "y"}, {first(1).path, first(1).action, first(1).key, first(1).collision, first(1).Any(0).Name, first(1).Any(1).Name})
        Dim last = config.nodes(1).node(0)
        Assert.Equal({"/c", "add", "k3", "save", "z"}, {last.path, last.action, last.key, last.collision, last.Any(0).Name})
    End Sub

    Public Class NamedMapping
        Inherits RegexMapping
        Public Property Name As String
    End Class

    Public Class Holder
        Public Property Items As New SerializableList(Of RegexMapping)
    End Class

    <Fact>
    Public Sub SerializableList_KeepsDerivedTypes()
        Dim source As New Holder
        source.Items.Add(New RegexMapping("^a"))
        ' The second item is a subclass, so the round trip checks that the list keeps the runtime
        ' type, not just the declared one.
        source.Items.Add(New NamedMapping With {.Pattern = "^b", .Name = "n"})
        Dim serializer As New XmlSerializer(GetType(Holder))
        Dim writer As New StringWriter()
        serializer.Serialize(writer, source)
        Dim copy = DirectCast(serializer.Deserialize(New StringReader(writer.ToString())), Holder)
        Assert.Equal(2, copy.Items.Count)
        Assert.Equal(GetType(RegexMapping), copy.Items(0).GetType())
        Assert.Equal("^a", copy.Items(0).Pattern)
        Dim named = Assert.IsType(Of NamedMapping)(copy.Items(1))
        Assert.Equal({"^b", "n"}, {named.Pattern, named.Name})
    End Sub

    <Fact>
    Public Sub RadixTree_SearchFindsLongestPrefix()
        Dim tree As New RadixTree(Of Char, String, String)(7)
        tree.Set("", "any")
        tree.Set("Tab", "tab")
        tree.Set("Tabs_", "tabs")
        Dim refined As Boolean
        ' "Tabx" runs past "Tab" but does not reach "Tabs_", so the longest stored prefix is
        ' "Tab".
        Assert.Equal("tab", tree.Search("Tabx", refined))
        Assert.Equal("tabs", tree.Search("Tabs_1", refined))
        ' "Ta" is shorter than every non-empty key, so only the empty key applies and acts as the
        ' fallback.
        Assert.Equal("any", tree.Search("Ta", refined))
        Assert.Equal("tabs", tree.Find("Tabs_"))
        ' Find needs an exact key, and "Tabs" was never stored.
        Assert.Null(tree.Find("Tabs"))
    End Sub

    <Fact>
    Public Sub VariableStrategy_TakesPrefixAndRegex()
        Dim strategy As New VariableStrategy(Of String)(New RegexMapping("^Tab_\d+$"), "s")
        ' The prefix is the literal text after the start anchor, up to the first regex construct.
        Assert.Equal("Tab_", strategy.Prefix)
        Assert.True(strategy.Regex.IsMatch("Tab_12"))
        Assert.False(strategy.Regex.IsMatch("Tab_x"))
        ' The b is optional here, so only "a" counts as prefix.
        Assert.Equal("a", New VariableStrategy(Of String)(New RegexMapping("ab*"), "s").Prefix)
        ' With an alternation no literal text is certain, so the prefix is empty.
        Assert.Equal("", New VariableStrategy(Of String)(New RegexMapping("a|b"), "s").Prefix)
    End Sub

End Class
