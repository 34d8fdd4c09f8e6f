' Represents one named, typed strategy parameter whose value is normalized on assignment. Numeric
' text becomes an Int64 or Double, true/false text becomes a Boolean, and character or expression
' text is stored trimmed, with a string form kept alongside. A parameter that allows conversion to
' an expression switches its type to EXPRESSION instead of failing when numeric or boolean text
' will not parse. Shared helpers validate candidate values, map type names to the enum and read
' parameters from XML, while ToXML writes one parameter out as an element.
Imports System.Xml

Public Class pcParameter
    Private mName As String
    Private mDescription As String
    Private mType As pmStruct.pmData.enumParamType
    Private mValue As Object
    Private mValueAsString As String
    Private mIsOptimized As Boolean
    Private mAllowConvertToExpression As Boolean

    Public Sub New(ByVal theName As String, _
             ByVal theDescription As String, _
             ByVal theType As pmStruct.pmData.enumParamType, _
             ByVal theValue As Object, _
             ByVal IsOptimized As Boolean, _
             ByVal theAllowConvertToExpression As Boolean)
        mName = theName
        mDescription = theDescription
        mAllowConvertToExpression = theAllowConvertToExpression
        mType = theType
        ' Type and the expression flag must be set before this, because the property setter parses
        ' the value according to them; a Nothing value throws here.
        Value = theValue
        mIsOptimized = IsOptimized
    End Sub

    ReadOnly Property Name() As String
        Get
            Name = mName
        End Get
    End Property

    ReadOnly Property Description() As String
        Get
            Description = mDescription
        End Get
    End Property

    ReadOnly Property Type() As pmStruct.pmData.enumParamType
        Get
            Type = mType
        End Get
    End Property

    ''' <summary>
    ''' Every assignment goes through SetValue, so Value and ValueAsString stay in step and the type
    ''' may change to EXPRESSION.
    ''' </summary>
    Property Value() As Object
        Set(ByVal val As Object)
            SetValue(val)
        End Set
        Get
            Return mValue
        End Get
    End Property

    ReadOnly Property ValueAsString() As String
        Get
            Return mValueAsString
        End Get
    End Property

    ReadOnly Property IsOptimized() As Boolean
        Get
            IsOptimized = mIsOptimized
        End Get
    End Property


    ''' <summary>
    ''' Test the object to see if it can be converted to the specified type.
    ''' </summary>
    ''' <param name="theObject">Input object</param>
    ''' <param name="theType">Specifies the type.  This is the ability to convert the object to this type.</param>
    ''' <returns></returns>
    ''' <remarks>Util for validating Money Mgmt Parameter values</remarks>
    Public Shared Function IsValueOfType(ByVal theObject As String, ByVal theType As pmStruct.pmData.enumParamType) As Boolean
        ' Null, empty or whitespace-only text is never valid, even for character types.
        If String.IsNullOrWhiteSpace(theObject) Then Return False

        ' This parses with the current culture, whereas SetValue and IsValidParameterValue parse
        ' with a US culture, so text such as "1,5" can be judged differently here than there.
        Dim pprovider As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Dim currencynumberstyle As Globalization.NumberStyles = Globalization.NumberStyles.AllowLeadingSign Or _
                                                                Globalization.NumberStyles.AllowDecimalPoint Or _
                                                                Globalization.NumberStyles.AllowThousands
        Dim stest As String = Convert.ToString(theObject).Trim()

        Select Case theType
            Case pmStruct.pmData.enumParamType.CHARACTER, pmStruct.pmData.enumParamType.EXPRESSION
                Return True
            Case pmStruct.pmData.enumParamType.NUMERIC
                Dim l As Int64 = 0
                Dim n As Double = 0.0
                ' Allows a leading sign, a decimal point and thousands separators, but no currency
                ' symbol or exponent. For example, "-1,250.5" fails the Int64 parse because of its
                ' nonzero fraction and passes the Double parse under comma grouping.
                If Int64.TryParse(stest, currencynumberstyle, pprovider, l) OrElse Double.TryParse(stest, currencynumberstyle, pprovider, n) Then
                    Return True
                Else
                    Return False
                End If
            Case pmStruct.pmData.enumParamType.TrueFalse
                Dim f As Boolean = False
                ' Boolean.TryParse accepts only True/False text in any case, so "1" and "0" are
                ' rejected here even though SetValue accepts them.
                If Boolean.TryParse(stest, f) Then Return True Else Return False
        End Select
        ' Reached for any type not matched above.
        Return False
    End Function

    ''' <summary>
    ''' Matches either the localized display text or a fixed English name, and "String" also maps to
    ''' CHARACTER; any other text throws InvalidCastException.
    ''' </summary>
    Public Shared Function ConvertStringToParamType(ByVal str As String) As pmStruct.pmData.enumParamType
        Select Case str
            Case pmResources.Properties.Resources.DISPLAY_PARAMTYPE_NUMERIC, "Numeric"
                Return pmStruct.pmData.enumParamType.NUMERIC
            Case pmResources.Properties.Resources.DISPLAY_PARAMTYPE_CHARACTER, "Character", "String"
                Return pmStruct.pmData.enumParamType.CHARACTER
            Case pmResources.Properties.Resources.DISPLAY_PARAMTYPE_TRUEFALSE, "TrueFalse"
                Return pmStruct.pmData.enumParamType.TrueFalse
            Case pmResources.Properties.Resources.DISPLAY_PARAMTYPE_EXPRESSION, "Expression"
                Return pmStruct.pmData.enumParamType.EXPRESSION
            Case Else
                Throw New InvalidCastException(str & " is not a valid enumParamType")
        End Select
    End Function


    ''' <summary>
    ''' Checks a value without building a parameter and reports the reason through sMsg; it returns
    ''' True with an empty sMsg when the value is valid. Only NUMERIC and TrueFalse are checked, and
    ''' every other type is accepted as it is.
    ''' </summary>
    Public Shared Function IsValidParameterValue(ByVal sName As String, ByVal t As pmStruct.pmData.enumParamType, ByVal val As Object, ByVal bAllowConversionToExpression As Boolean, ByRef sMsg As String) As Boolean
        sMsg = "" ' optimistically initialize

        ' everything can be a string
        If (IsNothing(val)) Then
            sMsg = "Parameter value is invalid - Argument is NULL"
            Return False
        End If

        Dim sTest As String = val.ToString().Trim()

        Select Case t
            Case pmStruct.pmData.enumParamType.NUMERIC
                Dim s As System.Globalization.NumberStyles = Globalization.NumberStyles.AllowLeadingSign Or _
                                                             Globalization.NumberStyles.AllowDecimalPoint Or _
                                                             Globalization.NumberStyles.AllowThousands
                Dim i As Int64 = 0
                Dim f As Double = 0.0

                ' Fails only when neither the Int64 parse nor the Double parse succeeds and the
                ' value may not become an expression; e.g. "abc" passes when conversion is
                ' allowed.
                If Not Int64.TryParse(sTest, s, pmDataSetProviders.tsiCustomization.Instance.USCulture, i) AndAlso _
                        Not Double.TryParse(sTest, s, pmDataSetProviders.tsiCustomization.Instance.USCulture, f) AndAlso _
                        Not bAllowConversionToExpression Then
                    sMsg = pmResources.Properties.Resources.ERROR_ARGUMENT_TYPE_NON_NUMERIC & ": " & sName & " (" & Convert.ToString(val) & ")"
                    Return False
                End If

            Case pmStruct.pmData.enumParamType.TrueFalse
                If GetType(System.ValueType) Is GetType(Boolean) Then Return True
                ' Accepts TRUE, 1, FALSE or 0 in any case after trimming. Other text fails unless
                ' conversion is allowed, in which case it falls through to the final True.
                Select Case sTest.ToUpper
                    Case "TRUE", "1", "FALSE", "0"
                        Return True
                    Case Else
                        If Not bAllowConversionToExpression Then
                            sMsg = pmResources.Properties.Resources.ERROR_ARGUMENT_TYPE_NON_BOOLEAN & ": " & sName & " (" & Convert.ToString(val) & ")"
                            Return False
                        End If

                End Select

            Case Else

        End Select

        ' everything is kosher if it gets here.
        Return True

    End Function

    ''' <summary>
    ''' Nothing throws before the stored value is touched. Otherwise the value and text are reset to
    ''' 0 and "0", then overwritten by the type branch. A failed parse logs, throws
    ''' ArgumentException and leaves that 0 in place, and an unknown type throws
    ''' InvalidCastException.
    ''' </summary>
    Private Sub SetValue(ByVal val As Object)
        If Not IsNothing(val) Then
            Dim sv As String = val.ToString().Trim()
            mValue = 0
            mValueAsString = "0"
            Select Case mType
                
                Case pmStruct.pmData.enumParamType.CHARACTER, pmStruct.pmData.enumParamType.EXPRESSION
                    mValue = sv
                    mValueAsString = sv

                Case pmStruct.pmData.enumParamType.NUMERIC

                    Dim currencynumberstyle As System.Globalization.NumberStyles = Globalization.NumberStyles.AllowLeadingSign Or _
                                                                Globalization.NumberStyles.AllowDecimalPoint Or _
                                                                Globalization.NumberStyles.AllowThousands
                    Dim l As Int64 = 0
                    Dim n As Double = 0.0

                    ' Int64 is tried first so whole numbers stay integral: "1,234" stores 1234 as
                    ' Int64 with text "1,234", while "2.5" fails that parse and stores Double 2.5.
                    If Int64.TryParse(sv, currencynumberstyle, pmDataSetProviders.tsiCustomization.Instance.USCulture, l) Then
                        mValue = l
                        mValueAsString = sv

                    ElseIf Double.TryParse(sv, currencynumberstyle, pmDataSetProviders.tsiCustomization.Instance.USCulture, n) Then
                        mValue = n
                        mValueAsString = sv

                    Else
                        ' With conversion allowed, unparseable text such as "avg*2" is kept as
                        ' text, and the type changes to EXPRESSION for every later assignment as
                        ' well.
                        If mAllowConvertToExpression Then
                            mValue = sv
                            mValueAsString = mValue
                            mType = pmStruct.pmData.enumParamType.EXPRESSION
                        Else
                            pmError.PexErrorLog.WriteArgs("Argument value '", Convert.ToString(val), _
                                "' cannot be converted to a numeric for parameter ", Name)
                            Throw New ArgumentException(pmResources.Properties.Resources.ERROR_ARGUMENT_TYPE_NON_NUMERIC & ": " & mName & " (" & Convert.ToString(val) & ")")


                        End If
                    End If


                Case pmStruct.pmData.enumParamType.TrueFalse
                    If GetType(System.ValueType) Is GetType(Boolean) Then
                        mValue = val
                        mValueAsString = val.ToString
                    Else
                        Select Case sv.ToUpper

                            ' Stored as a real Boolean with a fixed "True"/"False" string,
                            ' whatever case or digit form was supplied.
                            Case "TRUE", "1"
                                mValue = True
                                mValueAsString = "True"

                            Case "FALSE", "0"
                                mValue = False
                                mValueAsString = "False"

                            Case Else
                                If mAllowConvertToExpression Then
                                    mValue = val.ToString.Trim
                                    mValueAsString = mValue
                                    mType = pmStruct.pmData.enumParamType.EXPRESSION
                                Else
                                    pmError.PexErrorLog.WriteArgs("Argument cannot be converted to a boolean (True/False) ", Convert.ToString(val))
                                    Throw New ArgumentException(pmResources.Properties.Resources.ERROR_ARGUMENT_TYPE_NON_BOOLEAN & ": " & mName & " (" & Convert.ToString(val) & ")")

                                End If
                        End Select
                    End If

                Case Else
                    Throw New InvalidCastException("Invalid parameter type")
            End Select
        Else
            Throw New ArgumentException("pcParameter.SetValue() - Argument is NULL")
        End If

    End Sub

    ''' <summary>
    ''' Builds an element with Name, Description, Type and Value children; Type holds the enum
    ''' member name and Value its string form, and both branches write the same way. The element
    ''' belongs to a new XmlDocument, so a caller must import it before appending it to another
    ''' document.
    ''' </summary>
    Function ToXML() As XmlElement
        Dim XMLdoc As New XmlDocument()
        Dim ParameterNode As XmlNode
        Dim NameNode As XmlNode
        Dim DescrNode As XmlNode
        Dim TypeNode As XmlNode
        Dim ValueNode As XmlNode

        ParameterNode = XMLdoc.CreateElement("Parameter")

        'Name
        NameNode = XMLdoc.CreateElement("Name")
        NameNode.InnerText = Name
        ParameterNode.AppendChild(NameNode)

        'Description
        DescrNode = XMLdoc.CreateElement("Description")
        DescrNode.InnerText = Description
        ParameterNode.AppendChild(DescrNode)

        'Type
        TypeNode = XMLdoc.CreateElement("Type")
        TypeNode.InnerText = mType.ToString
        ParameterNode.AppendChild(TypeNode)

        Select Case mType
            Case pmStruct.pmData.enumParamType.NUMERIC
                ValueNode = XMLdoc.CreateElement("Value")
                ValueNode.InnerText = (Value)
                ParameterNode.AppendChild(ValueNode)

            Case Else
                ValueNode = XMLdoc.CreateElement("Value")
                ValueNode.InnerText = (Value)
                ParameterNode.AppendChild(ValueNode)

        End Select

        Return ParameterNode
    End Function


    ''' <summary>
    ''' Reads forward and creates one parameter per Parameter element from its Name, Description,
    ''' Value and Type attributes. Each is built with conversion allowed, so bad numeric or boolean
    ''' text becomes an expression instead of throwing, while a missing Value attribute reaches
    ''' SetValue as Nothing and throws. Returns Nothing if no Parameter element is found.
    ''' </summary>
    Public Shared Function XmlToParameterArray(ByVal xmlrdr As XmlReader) As pcParameter()
        Dim TempParm As pcParameter()
        Dim ParameterArray() As pcParameter = Nothing

        Do While xmlrdr.Read
            If xmlrdr.NodeType = XmlNodeType.Element And xmlrdr.Name = "Parameter" Then
                Dim name As String = xmlrdr.GetAttribute("Name")
                Dim descr As String = xmlrdr.GetAttribute("Description")
                Dim value As Object = xmlrdr.GetAttribute("Value")
                Dim type As String = xmlrdr.GetAttribute("Type")

                ' The array grows by one slot per element, copying the previous entries each time.
                If ParameterArray Is Nothing Then
                    ReDim ParameterArray(0)
                Else
                    TempParm = ParameterArray
                    ReDim ParameterArray(UBound(TempParm) + 1)
                    TempParm.CopyTo(ParameterArray, 0)
                End If

                ParameterArray(UBound(ParameterArray)) = New pcParameter(name, descr, ConvertStringToParamType(type), value, False, True)
            End If

            ' Stops at the first closing tag of any other element, such as an enclosing one, so
            ' only the parameters read up to that point are returned.
            If xmlrdr.NodeType = XmlNodeType.EndElement And xmlrdr.Name <> "Parameter" Then
                Return ParameterArray
            End If
        Loop
        Return ParameterArray
    End Function

End Class
