' Serves user-defined function code and return types from an array of UserFunctionRecord entries,
' looked up by name without regard to case. The constructor stores the application folder and the
' records. VerifyFunctions then loads the interpreter assembly from that folder and constructs a
' function-call object for each record. Records rejected for using a reserved name are dropped
' from the array, while any other rejection throws out of the constructor. The lookup methods all
' read the filtered array, and VerifyFunction checks a single function in the same way.
#Region " Imports "

Imports pmStruct

#End Region

Public Class DummyUserFunctionLibrary
    Implements IUserDefinedFunctionLibrary

#Region " Interface Implementation "

    Private mAppPath As String = Nothing
    Private mUFS() As pmStruct.pmData.UserFunctionRecord

    ''' <summary>
    ''' VerifyFunctions runs here, so construction fails when a record is rejected for any reason
    ''' other than a reserved name.
    ''' </summary>
    Sub New(ByVal appPath As String, ByVal ufs() As pmData.UserFunctionRecord)
        Me.mAppPath = appPath
        Me.mUFS = ufs
        Me.VerifyFunctions()
    End Sub

    Public Function FunctionText(ByVal functionName As String) As String Implements rentevik.IUserDefinedFunctionLibrary.FunctionText
        Dim sText As String
        sText = Me.FunctionTextByName(functionName)
        ' A missing name and a record with empty code both come back as Nothing, so
        ' ProvidesFunction reports False in either case.
        If sText = "" Then
            Return Nothing
        Else
            Return sText
        End If
    End Function

    Private Function FunctionTextByName(ByVal functionName As String) As String
        Dim sText As String = ""
        If Me.mUFS Is Nothing Then
            Return sText
        End If
        Dim fName As String = functionName.ToUpper
        For i As Integer = 0 To Me.mUFS.Length - 1
            ' The first record whose name matches, ignoring case, wins, and later records with the
            ' same name are never reached.
            If String.Compare(Me.mUFS(i).Name, functionName, True) = 0 Then
                sText = Me.mUFS(i).FunctionCode
                Exit For
            End If
        Next
        Return sText
    End Function

    Public Function FunctionReturnType(ByVal functionName As String) As String Implements rentevik.IUserDefinedFunctionLibrary.FunctionReturnType
        ' An unknown name or an empty library reports "Numeric". Otherwise the record's ReturnType
        ' member name is returned as text.
        Dim sType As String = "Numeric"
        If Me.mUFS Is Nothing Then
            Return sType
        End If
        Dim fName As String = functionName.ToUpper
        For i As Integer = 0 To Me.mUFS.Length - 1
            If String.Compare(Me.mUFS(i).Name, functionName, True) = 0 Then
                sType = Me.mUFS(i).ReturnType.ToString
                Exit For
            End If
        Next
        Return sType
    End Function

    Public Function ProvidesFunction(ByVal functionName As String) As Boolean Implements rentevik.IUserDefinedFunctionLibrary.ProvidesFunction
        Return (Me.FunctionText(functionName) Is Nothing = False)
    End Function

    Public Function VerifyFunction(ByVal appPath As String, ByVal functionName As String, ByVal functionText As String) As Boolean Implements rentevik.IUserDefinedFunctionLibrary.VerifyFunction
        ' appPath names the folder, and the DLL path is rebuilt from it on each call, so the
        ' assembly file must be in that folder.
        appPath = IO.Path.Combine(appPath, "pcEasyLanguageInterpreter.dll")
        Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(appPath)
        Dim args() As Object = {functionName, functionText, Me}
        ' Constructing the call object is the check itself. Any exception is rethrown with its
        ' inner message, so the method returns True or throws and never returns False.
        Try
            asm.CreateInstance("pcEasyLanguageInterpreter.ELUserDefinedFunctionCall", _
                False, Reflection.BindingFlags.CreateInstance, Nothing, args, Nothing, Nothing)
        Catch ex As Exception
            Throw New Exception("Function is not valid: " & ex.InnerException.Message)
        End Try
        Return True
    End Function

    Public Function VerifyFunction(ByVal functionName As String, ByVal functionText As String) As Boolean
        Return VerifyFunction(mAppPath, functionName, functionText)
    End Function

#End Region

#Region " Verify UserDefined Functions "

    ''' <summary>
    ''' Records whose construction fails with a message containing the reserved-word text are noted
    ''' by index, while any other failure stops the whole check.
    ''' </summary>
    Private Function VerifyFunctions() As Boolean
        If mUFS Is Nothing Then Return True

        'Create Object to Activate Easy Language User Function
        Dim appPath As String = IO.Path.Combine(Me.mAppPath, "pcEasyLanguageInterpreter.dll")
        Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(appPath)
        Dim obj As Object = Nothing
        Dim args() As Object
        Dim failedFuncs As New Collections.ArrayList, funs As Collections.ArrayList
        For i As Integer = 0 To mUFS.Length - 1
            args = New Object() {mUFS(i).Name, mUFS(i).FunctionCode, mUFS(i).ReturnType.ToString, Me}
            Try
                obj = asm.CreateInstance("pcEasyLanguageInterpreter.ELUserDefinedFunctionCall", _
                    False, Reflection.BindingFlags.CreateInstance, Nothing, args, Nothing, Nothing)
            Catch ex As Exception
                If ex.InnerException.Message.Contains(" is reserved in EasyLanguage.") Then
                    failedFuncs.Add(i)
                Else
                    Throw New Exception("Function is not valid: " & ex.InnerException.Message)
                End If
            Finally
                obj = Nothing
            End Try
        Next

        'If we've got function visible errors, remove them
        If failedFuncs.Count > 0 Then
            ' Remaining records keep their order. If every record was rejected, the array becomes
            ' Nothing, which the lookups treat as an empty library.
            funs = New Collections.ArrayList
            For i As Integer = 0 To mUFS.Length - 1
                If failedFuncs.Contains(i) = False Then funs.Add(mUFS(i))
            Next
            If funs.Count = 0 Then
                mUFS = Nothing
            Else
                mUFS = CType(funs.ToArray(GetType(pmData.UserFunctionRecord)), pmData.UserFunctionRecord())
            End If
        End If
        ' Every path that returns gives True, and failures leave by exception.
        Return True    '*** True means we've succeeded in verifying the System UserDefined Functions
    End Function

#End Region

End Class
