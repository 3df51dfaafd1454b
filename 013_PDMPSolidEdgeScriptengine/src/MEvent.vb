' Runs the methods configured for a named event in the transaction XML file against one shared
' CMainModule instance. HandleEvent loads the event's parameter list and walks its Methods table
' row by row. Each row's automate flag decides whether the named method is called by late binding:
' directly, after a yes/no prompt, or not at all. Every call gets the same input and output lists,
' so later methods see what earlier ones wrote to the output.
Imports PDMPConnector
Imports XPlmComDataTypes

Module MEvent
    ''' <summary>
    ''' One instance serves every event, so any state a called method keeps on it carries over
    ''' between HandleEvent calls.
    ''' </summary>
    Private m_MainModule As New CMainModule
    Private m_TransactionFile As String = MGlobal.transactionFile

    Public Function HandleEvent(ByVal eventName As String, ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList
                                ) As Boolean
        HandleEvent = Nothing 'Default return value
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
            log(3, "eventName=" & eventName)
            log(10, pInput)

            Dim xplmUtil As New XPlmComConnector.CXPlmUtilities
            Dim pPL As XPlmComDataTypes.IParameterList = xplmUtil.GetXmlParameterList(m_TransactionFile, eventName, Nothing)

            If pPL IsNot Nothing Then
                Dim tableMethods As XPlmComDataTypes.ITable = pPL.TableCollection.getItemByName("Methods")
                If tableMethods IsNot Nothing Then
                    For Each fColl As XPlmComDataTypes.CFieldCollection In tableMethods.FieldCollectionTable
                        Dim methodName As String = fColl.getItemByName2("methodName")
                        Dim automate As String = fColl.getItemByName2("automate")
                        Dim question As String = fColl.getItemByName2("question")
                        log(9, "methodName=" & methodName & " automate=" & automate & " question=" & question)

                        ' The value "0" skips the row, "1" runs it, and "2" runs it only if the
                        ' user answers Yes to the row's question. Any other value also results in
                        ' no call.
                        If automate <> "0" Then
                            If automate = "1" Then
                                CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
                            End If
                            If automate = "2" Then
                                If MsgBox(question, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
                                End If
                            End If
                        End If
                    Next
                End If
                ' True only means the event's section was found, even if no method ran. An
                ' exception leaves the Nothing default, which converts to False.
                HandleEvent = True
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function
End Module
