''' <summary>SetTagValue, the helper that writes a tag's value into a text.</summary>
Public Class HelperFuncsTests

    <Fact>
    Public Sub SetTagValueSetsAnElementThatIsThereAndKeepsTheRest()
        ' The text after the element also occurs inside it.
        Assert.Equal("<a>3</a>12", HelperFuncs.SetTagValue("<a>12</a>12", "a", "3"))
        ' With no opening tag, or no closing tag, there is no element to set.
        For Each Unchanged In {"a>1</a>", "<a>1"}
            Assert.Equal(Unchanged, HelperFuncs.SetTagValue(Unchanged, "a", "2"))
        Next
    End Sub

End Class
