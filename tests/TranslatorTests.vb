''' <summary>
''' The translator's rules, one case a branch, through /S as a user gives them: a leaf and one
''' operand first, then two operands, then three or more.
''' </summary>
<Collection("Console")>
Public Class TranslatorTests

    ''' <summary>
    ''' Each row pairs an expression with the TeX that /S must print for it. The rows also pin down
    ''' some contrasts. A one-letter operand stays plain: abs[char[x]] gives "| x |". A longer one
    ''' is prefixed with a backslash and wrapped in \left and \right: abs[char[xy]] gives "\left|
    ''' \xy \right|". The fract and function rows follow the same split. A comment marker selects
    ''' the bracket kind: none gives parentheses, (*i1i*) gives square brackets and (*i2i*) gives
    ''' braces.
    ''' </summary>
    <Theory>
    <InlineData("x", "x")>
    <InlineData("(*c1*)char[x]", "x")>
    <InlineData("dummy[alpha]", "\alpha")>
    <InlineData("char[cpartial]", "\partial")>
    <InlineData("string[""\xA1\xb2 a\,b""]", "\text{\textdegree ?B2 a\,b}")>
    <InlineData("id[char[x]]", "\left(x\right)")>
    <InlineData("id[(*i1i*)char[x]]", "\left[x\right]")>
    <InlineData("id[(*i2i*)char[x]]", "\left\{x\right\}")>
    <InlineData("lparen[(*i1i*)char[x]]", "\left[x\right.")>
    <InlineData("lparen[(*i2i*)char[x]]", "\left\{x\right.")>
    <InlineData("rparen[(*i2i*)char[x]]", "\left.x\right\}")>
    <InlineData("abs[char[x]]", "| x |")>
    <InlineData("abs[char[xy]]", "\left| \xy \right|")>
    <InlineData("sqrt[char[x]]", "\sqrt{x}")>
    <InlineData("plus[char[a],pm[char[b]]]", "a \pm b")>
    <InlineData("plus[char[a],char[b]]", "a + b")>
    <InlineData("fract[char[a],char[b]]", "a/b")>
    <InlineData("fract[char[a],char[bc]]", "a \left/ \bc \right.")>
    <InlineData("function[char[f],char[x]]", "f(x)")>
    <InlineData("function[char[f],char[xy]]", "f \left( \xy \right)")>
    <InlineData("function[oppartial[char[x]],char[f]]", "{\partial f \over \partial x}")>
    <InlineData("function[(*c1*)optotal[char[x],char[2]],char[y]]", "{d^2 y \over d x}")>
    <InlineData("power[char[e],times[char[i],char[t]]]", "e^{i t}")>
    <InlineData("substitution[char[f],equal[char[x],num[0,""0""]]]", "\left. f \right|_{x = 0}")>
    <InlineData("in[char[x],char[A]]", "{x \in A}")>
    <InlineData("sum[char[a],equal[char[i],char[1]],char[n]]", "\sum_{i = 1}^{n} a")>
    <InlineData("plus[char[a],minus[char[b]],char[c]]", "{a -b + c}")>
    <InlineData("indexes[1,2,x,i,jk,2]", "x_i_{jk}^2")>
    <InlineData("char[f,y,2]", "f''")>
    <InlineData("diacritical[4,1,0,0,0,char[v]]", "\vec{v'}")>
    <InlineData("diacritical[5,0,0,0,0,char[v]]", "\widehat{v}")>
    <InlineData("atop[char[a],char[b],char[c]]", "a \\ b \\ c")>
    <InlineData("equal[char[a],char[b],char[c]]", "a = b = c")>
    <InlineData("cup[char[A],char[B],char[C]]", "{A \cup B \cup C}")>
    Public Sub TranslatesEachRule(expression As String, tex As String)
        ' The translation is printed with one line ending, so that ending is added to the expected
        ' text. Run swaps Console.Out while it works, which is why this class shares the Console
        ' collection and never runs alongside another class that reads the console.
        Assert.Equal(tex & Environment.NewLine, JobTests.Run("/S", expression).Output)
    End Sub

End Class
