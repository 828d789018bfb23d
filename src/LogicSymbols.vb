''' <summary>
''' Keyboard characters, plus each connective and quantifier as either a plain ASCII sign or a
''' mathematical Unicode sign.
''' </summary>
Public Module LogicSymbols
    ''' <summary>
    ''' Equal unicode: U+003D
    ''' </summary>
    Public Const EqualsSign As Char = "="c

    ''' <summary>
    ''' Comma unicode: U+002C
    ''' </summary>
    Public Const Comma As Char = ","c

    ''' <summary>
    ''' Left parentheses unicode: U+0028
    ''' </summary>
    Public Const OpenParen As Char = "("c

    ''' <summary>
    ''' Left square brackets unicode: U+005B
    ''' </summary>
    Public Const OpenBracket As Char = "["c

    ''' <summary>
    ''' Left curly brackets or braces unicode: U+007B
    ''' </summary>
    Public Const OpenBrace As Char = "{"c

    ''' <summary>
    ''' Right parentheses unicode: U+0029
    ''' </summary>
    Public Const CloseParen As Char = ")"c

    ''' <summary>
    ''' Right square brackets unicode: U+005D
    ''' </summary>
    Public Const CloseBracket As Char = "]"c

    ''' <summary>
    ''' Right curly brackets or braces unicode: U+007D
    ''' </summary>
    Public Const CloseBrace As Char = "}"c

    ''' <summary>
    ''' Space unicode: U+0020
    ''' </summary>
    Public Const Space As Char = " "c

    ''' <summary>
    ''' Semicolon unicode: U+003B
    ''' </summary>
    Public Const Semicolon As Char = ";"c

    ''' <summary>
    ''' Asterisk unicode: U+002A
    ''' </summary>
    Public Const Asterisk As Char = "*"c

    ''' <summary>
    ''' Colon unicode: U+003A
    ''' </summary>
    Public Const Colon As Char = ":"c

    ''' <summary>
    ''' End of line character on Windows
    ''' </summary>
    Public ReadOnly LineBreak As String =
        If(Environment.OSVersion.Platform = PlatformID.Win32NT, Environment.NewLine, String.Empty)

    ''' <summary>
    ''' True gives the Unicode sign and False the plain one. With no argument, the Unicode sign is
    ''' used only while UpdateSettings.PlainSymbols is False. Every connective and quantifier
    ''' below follows the same rule.
    ''' </summary>
    Public ReadOnly Property Negation(Optional unicode As Boolean? = Nothing) As Char
        Get
            ' The setting is read on every call, so a change to PlainSymbols affects the next
            ' call and no result is cached.
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "~"c, "¬"c)
        End Get
    End Property

    Public ReadOnly Property Conjunction(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "&"c, "∧"c)
        End Get
    End Property

    Public ReadOnly Property Disjunction(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "|"c, "∨"c)
        End Get
    End Property

    Public ReadOnly Property Implication(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, ">"c, "→"c)
        End Get
    End Property

    Public ReadOnly Property Equivalence(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "%"c, "↔"c)
        End Get
    End Property

    ''' <summary>
    ''' In plain mode this gives "&gt;", the same character as Implication, so plain text cannot
    ''' tell the two apart.
    ''' </summary>
    Public ReadOnly Property StrictImplication(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, ">"c, "⇒"c)
        End Get
    End Property

    ''' <summary>
    ''' In plain mode this gives "%", the same character as Equivalence.
    ''' </summary>
    Public ReadOnly Property StrictEquivalence(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "%"c, "⇔"c)
        End Get
    End Property

    Public ReadOnly Property Inequality(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "#"c, "≠"c)
        End Get
    End Property

    Public ReadOnly Property UniversalQuantifier(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "!"c, "∀"c)
        End Get
    End Property

    Public ReadOnly Property ExistentialQuantifier(Optional unicode As Boolean? = Nothing) As Char
        Get
            If Not unicode.HasValue Then unicode = Not UpdateSettings.PlainSymbols
            Return If(Not unicode, "?"c, "∃"c)
        End Get
    End Property
End Module
