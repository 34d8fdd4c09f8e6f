Imports System.IO
Imports System.Reflection
Imports pmInterface

Public Module pcMoneyManagement
    ''' <summary>
    ''' Creates a plug-in with no saved parameters, portfolio or group. ApplyMoneyManagement reads
    ''' Portfolio, so this object can describe itself but cannot size orders.
    ''' </summary>
    Function GetDefaultMMObject(ByVal theComponentID As Integer) As MoneyManager
        GetDefaultMMObject = GetMM(theComponentID, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Return an instance of the requested type of Money Management object (MM Object).
    ''' </summary>
    ''' <param name="componentID">The ID of the MM Object to create</param>
    ''' <param name="mmParams">The parameters value that are was loaded, if any.  Can be Nothing</param>
    ''' <returns>An instance of the requested MM Object.</returns>
    ''' <remarks></remarks>
    Function GetMM(ByVal componentID As Integer, _
                   ByVal mmParams As List(Of pcParameter),
                   ByRef port As pcPortfolio,
                   ByRef grp As pcGroup
                   ) As MoneyManager
        ' IDs of 1 or below return Nothing without any lookup or file access.
        If componentID <= 1 Then Return Nothing

        Dim theMMobj As pmMoneyManagementBase = Nothing
        Dim moneymgr As MoneyManager = Nothing

        Try
            
            ' Get the DLL name using the class ID
            Dim ds As New pmDataSetProviders.dspStrategy
            Dim theComponentInfo As pmStruct.pmData.ComponentInfo = ds.ComponentByID(componentID)

            ' Check to see if the file exists
            Dim fileInfo As New System.IO.FileInfo(theComponentInfo.DLLName)
            Dim bFiledExists As Boolean = fileInfo.Exists

            ' A missing file is reported before any load attempt, and the message names the
            ' configured path.
            If bFiledExists = False Then
                Dim sb As New System.Text.StringBuilder
                sb.AppendFormat(pmResources.Properties.Resources.ERROR_MM_OBJECT_NOT_FOUND, componentID, theComponentInfo.DLLName)
                Throw New pmError.Exceptions.DLLNameNotFoundException(sb.ToString)
            End If

            ' Any failure while loading the assembly, creating or casting the class, or
            ' initializing it is rethrown as DLLNameInvalidException without the original
            ' exception attached.
            Try
                'Check to make sure dll is a valid risk strategy object
                theMMobj = CType(Assembly.LoadFrom(theComponentInfo.DLLName).CreateInstance(theComponentInfo.DLLClass), pmMoneyManagementBase)
                theMMobj.Initialize(componentID)

                If pmDataSetProviders.dspLogCfg.DebugLogsEnabled Then
                    Dim grpname As String = ""
                    If Not grp Is Nothing Then grpname = grp.Name
                    theMMobj.EnableQALogging(pmDataSetProviders.dspLogCfg.MoneyManagementLog(True, grpname))
                End If
            Catch ex As Exception
                ' throw Not a Valid Money Management object error
                theMMobj = Nothing
                Dim sb As New System.Text.StringBuilder
                sb.AppendFormat(pmResources.Properties.Resources.ERROR_MM_OBJECT_INVALID, componentID, theComponentInfo.DLLName)
                Throw New pmError.Exceptions.DLLNameInvalidException(sb.ToString)
            End Try
            If theMMobj Is Nothing Then
                Return Nothing
            End If

            moneymgr = New MoneyManager(port, grp, theComponentInfo.ComponentID, theMMobj)
            
            ' Saved values are pushed to the plug-in in list order. An exception from any
            ' SetParameter call aborts the load and reaches the outer handler.
            If Not mmParams Is Nothing Then
                For Each parm As pcParameter In mmParams
                    moneymgr.SetParameter(parm.Name, parm.Value)
                Next
            End If
            Return moneymgr

        Catch ex As Exception
            pmError.PexErrorLog.Write("pcMoneyManagement.GetMM() - Exception: " & ex.Message)
            pmError.PexErrorLog.Write(vbTab & "while loading Component ID = " & Convert.ToString(componentID))
            If Not ex.InnerException Is Nothing Then
                pmError.PexErrorLog.Write(vbTab & ex.InnerException.Message)
            End If
            ' Logs the failure, then rethrows with the original stack trace, so callers still see
            ' the specific exception type.
            Throw
        End Try

    End Function

End Module
