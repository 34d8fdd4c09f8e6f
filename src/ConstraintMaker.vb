' Creates constraint objects from a constraint type or from an XML string, and converts between
' constraint types and their display names. GetConstraint(String) first reads the Type attribute
' of the first Constraint element through TypeFromXML. It then builds an empty constraint of that
' type through GetConstraint(enumConstraintType), and fills its parameters by parsing the same
' string again in BuildFromXML. Ratio types become MarginOrOpenRatioConstraint objects and the two
' count types become MaximumPositionsConstraint objects, and each gets SetType and then
' InitParameters before it is returned. Besides the names ConstraintTypeName writes, TypeFromStr
' also accepts "Open Position" names without "Net".
#Region " Imports "
Imports pmStruct
Imports pmStruct.pmData
Imports System.Xml
Imports System.IO

#End Region


Public Class ConstraintMaker

#Region " Members "

    'Type of Constraint Object
    Private mType As enumConstraintType = enumConstraintType.ctNone

#End Region

#Region " Methods.Create New Constraint "

    ''' <summary>
    ''' The first Select maps each ratio type to its ratio kind and denominator, for example
    ''' ctShortPosToFixed gives rtShortPos with denFixed and stays a value constraint (nType 0).
    ''' ctNone returns Nothing at once. A value not listed keeps nType 0, with both enums left at
    ''' their default values.
    ''' </summary>
    Public Function GetConstraint(ByVal typ As enumConstraintType) As pcConstraint
        Dim nType As Integer = 0 '0 - Value Constraint; 1 - Limit Constraint
        Dim C As pcConstraint = Nothing
        Dim eDenomType As enumDenomType
        Dim eRatioType As enumRatioType
        Select Case typ
            Case enumConstraintType.ctMarginToEquity
                eRatioType = enumRatioType.rtMargin
                eDenomType = enumDenomType.denEquity
            Case enumConstraintType.ctMarginToFixed
                eRatioType = enumRatioType.rtMargin
                eDenomType = enumDenomType.denFixed
            Case enumConstraintType.ctOpenPosToEquity
                eRatioType = enumRatioType.rtNetOpenPos
                eDenomType = enumDenomType.denEquity
            Case enumConstraintType.ctOpenPosToFixed
                eRatioType = enumRatioType.rtNetOpenPos
                eDenomType = enumDenomType.denFixed
            Case enumConstraintType.ctLongPosToEquity
                eRatioType = enumRatioType.rtLongPos
                eDenomType = enumDenomType.denEquity
            Case enumConstraintType.ctLongPosToFixed
                eRatioType = enumRatioType.rtLongPos
                eDenomType = enumDenomType.denFixed
            Case enumConstraintType.ctShortPosToEquity
                eRatioType = enumRatioType.rtShortPos
                eDenomType = enumDenomType.denEquity
            Case enumConstraintType.ctShortPosToFixed
                eRatioType = enumRatioType.rtShortPos
                eDenomType = enumDenomType.denFixed
            ' Count constraints need no ratio or denominator, so both are set to their None
            ' members, and nType 1 sends the second Select to MaximumPositionsConstraint.
            Case enumConstraintType.ctMaxNumOpenPos, enumConstraintType.ctMaxNumPosPerSym
                eRatioType = enumRatioType.rtNone
                eDenomType = enumDenomType.denNone
                nType = 1
            Case enumConstraintType.ctGrossPosToEquity
                eRatioType = enumRatioType.rtGrossPos
                eDenomType = enumDenomType.denEquity
            Case enumConstraintType.ctGrossPosToFixed
                eRatioType = enumRatioType.rtGrossPos
                eDenomType = enumDenomType.denFixed
            Case enumConstraintType.ctNone
                Return Nothing
        End Select
        Select Case nType
            Case 0  'Value Constraint
                C = New MarginOrOpenRatioConstraint(eRatioType, eDenomType, 1)
                ' Neither constructor receives typ, so the type is stored on the object after
                ' construction, before its parameters are initialised.
                C.SetType(typ)
                C.InitParameters()
            Case 1  'Limit Constraint
                Dim useMaxPosPerSym As Boolean = False
                ' Only ctMaxNumPosPerSym turns on the per-symbol flag; ctMaxNumOpenPos leaves it
                ' False, so one class serves both count types.
                If typ = enumConstraintType.ctMaxNumPosPerSym Then
                    useMaxPosPerSym = True
                End If
                C = New MaximumPositionsConstraint(useMaxPosPerSym, Nothing)
                C.SetType(typ)
                C.InitParameters()
            Case Else
                C = Nothing
        End Select
        Return (C)
    End Function

    ''' <summary>
    ''' Empty or Nothing input yields Nothing without parsing. A Type attribute that is missing or
    ''' unknown maps to ctNone, so GetConstraint returns Nothing and BuildFromXML is never called.
    ''' Otherwise the string is parsed twice, once for the type and once for the parameters.
    ''' </summary>
    Public Function GetConstraint(ByVal xml As String) As pcConstraint

        'Nothing
        If xml Is Nothing OrElse xml = "" Then Return Nothing

        'Get Type
        Dim eTyp As enumConstraintType = TypeFromXML(xml)

        'Value or Open Position Constraint
        Dim C As pcConstraint = GetConstraint(eTyp)

        'Load Params
        If C Is Nothing = False Then Me.BuildFromXML(xml, C)

        'Return Constraint
        Return C
    End Function

    ''' <summary>
    ''' Returns the type named by the Type attribute of the first Constraint element, so
    ''' &lt;Constraint Type="Margin to Fixed Capital"&gt; gives ctMarginToFixed. A string with no
    ''' Constraint element, or with an unknown name, gives ctNone, and malformed XML makes the
    ''' reader throw.
    ''' </summary>
    Public Shared Function TypeFromXML(ByVal xmlstr As String) As enumConstraintType

        'Create the StringReader
        Dim FS As StringReader = New StringReader(xmlstr)

        'Create the XMLTextReader
        Dim XML As XmlTextReader = New XmlTextReader(FS)
        ' With no resolver, the reader does not fetch external DTDs or entities that the string
        ' refers to.
        XML.XmlResolver = Nothing

        'Parse the XML
        If XML.NodeType = XmlNodeType.None Then
            ' A new reader sits before the first node, so it needs one Read before NodeType and
            ' Name describe anything.
            XML.Read()
        End If
        ' Skips the declaration, comments, whitespace and any other elements until it reaches the
        ' Constraint start tag or the end of the input.
        While Not (XML.NodeType = XmlNodeType.Element And XML.Name = "Constraint")
            If Not XML.Read() Then Exit While
        End While

        'Load Info
        If XML.NodeType = XmlNodeType.Element And XML.Name = "Constraint" Then
            Dim sPropName As String = XML.GetAttribute("Type")
            Return TypeFromStr(sPropName)
        End If

        'We should not get here
        Return enumConstraintType.ctNone

    End Function

#End Region

#Region " Serialization "

    ''' <summary>
    ''' These names are the strings TypeFromStr recognises, so changing one here without changing
    ''' TypeFromStr makes that name load as ctNone. Values outside the listed members throw.
    ''' </summary>
    Public Shared Function ConstraintTypeName(ByVal typ As enumConstraintType) As String
        Select Case typ
            Case enumConstraintType.ctMarginToEquity
                Return "Margin to Equity"
            Case enumConstraintType.ctMarginToFixed
                Return "Margin to Fixed Capital"
            Case enumConstraintType.ctOpenPosToEquity
                Return "Net Open Position to Equity"
            Case enumConstraintType.ctOpenPosToFixed
                Return "Net Open Position to Fixed Capital"
            Case enumConstraintType.ctLongPosToEquity
                Return "Long Position to Equity"
            Case enumConstraintType.ctLongPosToFixed
                Return "Long Position to Fixed Capital"
            Case enumConstraintType.ctShortPosToEquity
                Return "Short Position to Equity"
            Case enumConstraintType.ctShortPosToFixed
                Return "Short Position to Fixed Capital"
            Case enumConstraintType.ctMaxNumOpenPos
                Return "Maximum Number of Open Positions"
            Case enumConstraintType.ctGrossPosToEquity
                Return "Gross Open Position to Equity"
            Case enumConstraintType.ctGrossPosToFixed
                Return "Gross Open Position to Fixed Capital"
            Case enumConstraintType.ctMaxNumPosPerSym
                Return "Maximum Number of Open Positions per Symbol"
            Case enumConstraintType.ctNone
                Return "None"
            Case Else
                Throw New Exception("Unknown Constraint Type")
        End Select
    End Function

    ''' <summary>
    ''' Works as the reverse of ConstraintTypeName. Any unlisted string, including Nothing, gives
    ''' ctNone instead of an error.
    ''' </summary>
    Public Shared Function TypeFromStr(ByVal sTyp As String) As enumConstraintType
        Select Case sTyp
            Case "Margin to Equity"
                Return enumConstraintType.ctMarginToEquity
            Case "Margin to Fixed Capital"
                Return enumConstraintType.ctMarginToFixed
            Case "Open Position to Equity", "Net Open Position to Equity"
                Return enumConstraintType.ctOpenPosToEquity
            Case "Open Position to Fixed Capital", "Net Open Position to Fixed Capital"
                Return enumConstraintType.ctOpenPosToFixed
            Case "Long Position to Equity"
                Return enumConstraintType.ctLongPosToEquity
            Case "Long Position to Fixed Capital"
                Return enumConstraintType.ctLongPosToFixed
            Case "Short Position to Equity"
                Return enumConstraintType.ctShortPosToEquity
            Case "Short Position to Fixed Capital"
                Return enumConstraintType.ctShortPosToFixed
            Case "Maximum Number of Open Positions"
                Return enumConstraintType.ctMaxNumOpenPos
            Case "Gross Open Position to Equity"
                Return enumConstraintType.ctGrossPosToEquity
            Case "Gross Open Position to Fixed Capital"
                Return enumConstraintType.ctGrossPosToFixed
            Case "Maximum Number of Open Positions per Symbol"
                Return enumConstraintType.ctMaxNumPosPerSym
            Case "None"
                Return enumConstraintType.ctNone
            Case Else
                Return enumConstraintType.ctNone
        End Select
    End Function

    ''' <summary>
    ''' Like TypeFromXML, reading starts at the first Constraint element, past any XML
    ''' declaration or whitespace before it.
    ''' </summary>
    Public Sub BuildFromXML(ByVal xmlstr As String, ByVal constraint As pcConstraint)

        'Create the StringReader
        Dim FS As StringReader = New StringReader(xmlstr)

        'Create the XMLTextReader
        Dim XML As XmlTextReader = New XmlTextReader(FS)
        ' Uses the same reader setup and scan as TypeFromXML, so both methods stop at the same
        ' Constraint element.
        XML.XmlResolver = Nothing

        'Parse the XML
        If XML.NodeType = XmlNodeType.None Then
            XML.Read()
        End If
        While Not (XML.NodeType = XmlNodeType.Element And XML.Name = "Constraint")
            If Not XML.Read() Then Exit While
        End While

        'Load Entry Info
        If XML.NodeType = XmlNodeType.Element And XML.Name = "Constraint" Then
            Dim sPropName As String = XML.GetAttribute("Type")
            ' The parsed type is kept only in mType. The constraint passed in keeps whatever type
            ' its creator gave it.
            Me.mType = TypeFromStr(sPropName)

            ' The outer loop walks forward to a Parameters element. The inner loop then adds one
            ' parameter for each Parameter element until the Parameters end tag, and that same end
            ' tag stops the outer loop. So only the first Parameters block is read. Without a
            ' Parameters element, reading runs to the end of the string.
            While XML.Read
                If XML.NodeType = XmlNodeType.Element And XML.Name = "Parameters" Then
                    While XML.Read()
                        If XML.NodeType = XmlNodeType.Element And XML.Name = "Parameter" Then
                            Dim pName As String = XML.GetAttribute("Name")
                            ' Value is passed on as the raw attribute string whatever the declared
                            ' type, and a missing Value attribute passes Nothing.
                            Dim pVal As Object = XML.GetAttribute("Value")
                            ' The Type attribute must spell an enumParamType member name or
                            ' number. Enum.Parse throws otherwise, including when the attribute is
                            ' missing, and any parameters already added stay on the constraint.
                            Dim pTyp As enumParamType = CType([Enum].Parse(GetType(enumParamType), XML.GetAttribute("Type")), enumParamType)
                            constraint.AddParameter(pName, pTyp, pVal, "")
                        End If
                        If XML.NodeType = XmlNodeType.EndElement And XML.Name = "Parameters" Then
                            Exit While
                        End If
                    End While

                End If
                If XML.NodeType = XmlNodeType.EndElement And XML.Name = "Parameters" Then
                    Exit While
                End If
            End While

        End If

    End Sub


#End Region

End Class
