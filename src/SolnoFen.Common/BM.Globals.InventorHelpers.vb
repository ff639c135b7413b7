' Wraps Inventor API calls for running named commands, building mini toolbars, switching the Vault
' add-in, handling transactions and reading the active design project. Nearly every wrapper
' catches exceptions, clears Err and returns Nothing, False, an empty string or zero, so callers
' find failures by checking results rather than catching. Mini toolbar builders fall back to
' GenerateUniqueControlName when no internal name is given. Transaction starters return the
' transaction through a ByRef argument, and the end and abort helpers reset that argument to
' Nothing, so a typical sequence is S_Start_Transaction, the edits, then
' S_Transaction_NoChanges_are_Done or S_End_Transaction. The Vault helpers cache the add-in in
' _addInHost on first use.
Option Explicit On

Imports Inventor

Partial Friend Class InventorHelpers

    ''' <summary>
    ''' Destroys an icon and frees any memory the icon occupied.
    ''' </summary>
    ''' <param name="handle">
    '''    Handle to the icon to be destroyed. The icon must not be in use.
    '''    The function destroys the icon even if it is shared.
    ''' </param>
    ''' <returns>If the function succeeds, the return value is true.</returns>
    ''' <remarks>
    ''' An application should not attempt to destroy icons loaded by the LoadIcon
    ''' function.
    ''' </remarks>
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="DestroyIcon", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function DestroyIcon(ByVal handle As IntPtr) As Boolean
    End Function

#Region "App"

    Friend Sub S_App_CommandManager_AppPasteCmd()
        Try
            ' ControlDefinitions.Item throws for an unknown command name, so an unregistered
            ' command ends in the Catch and nothing runs.
            Dim oControlDef = GetCommandManager().ControlDefinitions.Item("AppPasteCmd")
            If oControlDef IsNot Nothing Then S_App_CommandManager_ControlDefinition_Excute(oControlDef, True, True)
        Catch
            Err.Clear()
        End Try
    End Sub
    Friend Sub S_App_CommandManager_AppPasteSpecialCmd()
        Try
            Dim oControlDef = GetCommandManager().ControlDefinitions.Item("AppPasteSpecialCmd")
            If oControlDef IsNot Nothing Then S_App_CommandManager_ControlDefinition_Excute(oControlDef, True, True)
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Execute2 is used by default, with oSync passed through; Execute is used only when oEx2 is
    ''' False. Exceptions are swallowed without clearing Err, and DoEvents is skipped when execution
    ''' throws.
    ''' </summary>
    Friend Sub S_App_CommandManager_ControlDefinition_Excute(ByRef oControlDef As ControlDefinition, Optional oEx2 As Boolean = True, Optional oSync As Boolean = True)
        Try
            If oEx2 = True Then
                oControlDef.Execute2(oSync)
            Else
                oControlDef.Execute()
            End If
            ' Lets the user interface process messages that the command queued before control
            ' returns to the caller.
            S_App_UserInterfaceManager_DoEvents()
        Catch
        End Try
    End Sub
    Friend Sub S_App_CommandManager_AppViewCubeViewResetToFrontCmd()
        Try
            Dim oControlDef = GetCommandManager().ControlDefinitions.Item("AppViewCubeViewResetToFrontCmd")
            If oControlDef IsNot Nothing Then
                S_App_CommandManager_ControlDefinition_Excute(oControlDef, True, True)
                ' Runs DoEvents a second time, after the one inside the execute helper, so the
                ' view reset gets another pass before the caller continues.
                S_App_UserInterfaceManager_DoEvents()
            End If
        Catch
            Err.Clear()
        End Try
    End Sub


#Region "Ribbon"

    Friend Function f_CMD_MiniToolBar_Create() As MiniToolbar
        Return GetCommandManager().CreateMiniToolbar
    End Function
    ''' <summary>
    ''' When oUpdateValue is False, oNewPosition is ignored and the call only reads the position.
    ''' When it is True, the new point is assigned and the position the toolbar then reports is
    ''' returned.
    ''' </summary>
    Friend Function f_CMD_MiniToolBar_Position(ByRef oMTBar As MiniToolbar, Optional oNewPosition As Inventor.Point2d = Nothing, Optional oUpdateValue As Boolean = False) As Inventor.Point2d
        Try
            If oUpdateValue Then oMTBar.Position = oNewPosition
            Return oMTBar.Position
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_CMD_MiniToolBar_Controls(oMTBar As MiniToolbar) As MiniToolbarControls
        Try
            Return oMTBar.Controls
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_CMD_MiniToolBar_MiniToolBarCbo_Item(oMiniToolbarComboBox As MiniToolbarComboBox, Optional IName As String = "MTB_Options") As Inventor.MiniToolbarListItem
        Try
            Return oMiniToolbarComboBox.Item(IName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_CMD_MiniToolBar_Controls_Item(oMTBarControls As MiniToolbarControls, Optional IName As String = "MTB_Options") As MiniToolbarControl
        Try
            Return oMTBarControls.Item(IName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' An empty oIName is replaced with a generated name, so several labels can be added without
    ''' the caller choosing names.
    ''' </summary>
    Friend Function f_CMD_MiniToolBar_Controls_AddLabel(ByRef oMTBarControls As MiniToolbarControls, oText As String, oToolTipText As String, Optional oIName As String = "", Optional oSTIcon As Object = Nothing, Optional oLargeIcon As Object = Nothing) As MiniToolbarControl
        Try
            If oIName = String.Empty Then oIName = GenerateUniqueControlName(oMTBarControls)
            Return oMTBarControls.AddLabel(oIName, oText, oToolTipText, oSTIcon, oLargeIcon)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_CMD_MiniToolBar_Controls_AddNewLine(ByRef oMTBarControls As MiniToolbarControls) As MiniToolbarControl
        Try
            Return oMTBarControls.AddNewLine()
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Tries candidates ending in 100 through 1000, each made of _messageTitle, f_CI_UniqueId and
    ''' the number. It returns the first one the lookup reports as absent; Item throws for a missing
    ''' name and the lookup turns that into Nothing. If names ending in 100 and 101 exist, it
    ''' returns the one ending in 102. When all 901 are taken, it returns an empty string.
    ''' </summary>
    Private Function GenerateUniqueControlName(oMtBarControls As MiniToolbarControls) As String
        Try
            For intId = 100 To 1000

                Dim CheckId = _messageTitle & f_CI_UniqueId & intId

                If f_CMD_MiniToolBar_Controls_Item(oMtBarControls, CheckId) Is Nothing Then Return CheckId
            Next
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same search as GenerateUniqueControlName, but it checks the items of a combo box instead of
    ''' the toolbar's controls.
    ''' </summary>
    Private Function GenerateUniqueComboBoxName(oMiniToolbarComboBox As MiniToolbarComboBox) As String
        Try
            For intId = 100 To 1000

                Dim CheckId = _messageTitle & f_CI_UniqueId & intId

                If f_CMD_MiniToolBar_MiniToolBarCbo_Item(oMiniToolbarComboBox, CheckId) Is Nothing Then Return CheckId
            Next
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    Friend Function f_CMD_MiniToolBar_Controls_AddCheckBox(ByRef oMTBarControls As MiniToolbarControls, oMTDisName As String, oToolTipText As String, Optional oIName As String = "", Optional oChecked As Boolean = True, Optional oSTIcon As Object = Nothing, Optional oLargeIcon As Object = Nothing) As MiniToolbarCheckBox
        Try
            If oIName = String.Empty Then oIName = GenerateUniqueControlName(oMTBarControls)
            Return oMTBarControls.AddCheckBox(oIName, oMTDisName, oToolTipText, oChecked)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_CMD_MiniToolBar_Controls_AddComboBox(ByRef oMTBarControls As MiniToolbarControls,
                                                           Optional oIName As String = "", Optional oShowIcon As Boolean = False, Optional oShowText As Boolean = True, Optional oTWidth As Integer = 0) As MiniToolbarComboBox
        Try
            If oIName = String.Empty Then oIName = GenerateUniqueControlName(oMTBarControls)
            Return oMTBarControls.AddComboBox(oIName, oShowIcon, oShowText, oTWidth)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Passes every argument straight to AddItem, with no name generation. An empty oIName reaches
    ''' the API as given.
    ''' </summary>
    Friend Function f_CMD_MiniToolBar_Controls_ComboBox_MiniToolbarListItem(ByRef oMTBarCbo As MiniToolbarComboBox,
                                                                            oText As String, oToolTipText As String, Optional oIName As String = "",
                                                                               Optional oAllowDelete As Boolean = False, Optional oSTIcon As Object = Nothing, Optional oLargeIcon As Object = Nothing, Optional oIndex As Integer = 0) As Inventor.MiniToolbarListItem
        Try
            Return oMTBarCbo.AddItem(oText, oToolTipText, oIName, oAllowDelete, oSTIcon, oLargeIcon, oIndex)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The property is written only when it differs from oVisible. True means the property was read
    ''' without error, not that it changed.
    ''' </summary>
    Friend Function f_CMD_MiniToolBar_Control_changeVisible(ByRef oMiniToolbarControl As MiniToolbarControl, Optional oVisible As Boolean = False) As Boolean
        Try
            If Not oMiniToolbarControl.Visible = oVisible Then oMiniToolbarControl.Visible = oVisible
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Private Function AddButtonControl(ByRef oMTBarControls As MiniToolbarControls, oMTDisName As String, oToolTipText As String, oIName As String, oChecked As Boolean, oSTIcon As Object, oLargeIcon As Object) As MiniToolbarButton
        Try
            If oIName = String.Empty Then oIName = GenerateUniqueControlName(oMTBarControls)
            Return oMTBarControls.AddButton(oIName, oMTDisName, oToolTipText, oSTIcon, oLargeIcon)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function AddValueEditorControl(ByRef oMTBarControls As MiniToolbarControls, oMTDisName As String, oStartValue As String, ouOM As UnitsTypeEnum, oToolTipText As String,
                                           oIName As String, oSelectText As Boolean, otWidth As Integer,
                                           oSTIcon As Object, oLargeIcon As Object) As MiniToolbarValueEditor
        Try
            If oIName = String.Empty Then oIName = GenerateUniqueControlName(oMTBarControls)
            ' A zero unit type only shows a message box. The value editor is still created with
            ' that unit type afterwards.
            If ouOM = 0 Then MsgBox("Configure a UOM")
            Return oMTBarControls.AddValueEditor(oIName, oMTDisName, ouOM, oStartValue, oToolTipText, otWidth, oSTIcon, oLargeIcon)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function FocusValueEditor(ByRef oMTvalueEditor As MiniToolbarValueEditor) As Boolean
        Try
            oMTvalueEditor.SetFocus()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' With GettExp True, the current expression is returned and SetExp is ignored. Otherwise
    ''' SetExp is assigned and the expression is read back, so the result is what the editor holds
    ''' after the assignment.
    ''' </summary>
    Private Function ValueEditorExpression(ByRef oMtValueEditor As MiniToolbarValueEditor, GettExp As Boolean, SetExp As String) As String
        Try
            If GettExp = True Then Return oMtValueEditor.Expression
            oMtValueEditor.Expression = SetExp
            Return oMtValueEditor.Expression
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Each Show* helper writes its flag only when the value differs and returns True unless
    ''' accessing the toolbar throws.
    ''' </summary>
    Friend Function f_CMD_MiniToolBar_ShowApply(ByRef oMTBar As MiniToolbar, Optional oShow As Boolean = True) As Boolean
        Try
            If Not oMTBar.ShowApply = oShow Then oMTBar.ShowApply = oShow
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_CMD_MiniToolBar_ShowCancel(ByRef oMTBar As MiniToolbar, Optional oShow As Boolean = True) As Boolean
        Try
            If Not oMTBar.ShowCancel = oShow Then oMTBar.ShowCancel = oShow
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_CMD_MiniToolBar_ShowHandle(ByRef oMTBar As MiniToolbar, Optional oShow As Boolean = True) As Boolean
        Try
            If Not oMTBar.ShowHandle = oShow Then oMTBar.ShowHandle = oShow
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_CMD_MiniToolBar_ShowOK(ByRef oMTBar As MiniToolbar, Optional oShow As Boolean = True) As Boolean
        Try
            If Not oMTBar.ShowOK = oShow Then oMTBar.ShowOK = oShow
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_CMD_MiniToolBar_ShowOptionBox(ByRef oMTBar As MiniToolbar, Optional oShow As Boolean = True) As Boolean
        Try
            If Not oMTBar.ShowOptionBox = oShow Then oMTBar.ShowOptionBox = oShow
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_CMD_MiniToolBar_Delete(ByRef oMtBar As MiniToolbar) As Boolean
        Try
            oMtBar.Delete()
            ' The parameter is ByRef, so the caller's variable is cleared only after Delete
            ' succeeds. If Delete throws, the caller's variable is left unchanged.
            oMtBar = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_CMD_MiniToolBar_DeleteAll() As Boolean
        ' Declared as Object, so GetMiniToolbars is resolved through late binding at run time.
        Dim oApp As Object = GetCommandManager()
        Try
            For Each oMtBar As MiniToolbar In oApp.GetMiniToolbars
                ' Each deletion has its own Try, so a toolbar that fails to delete does not stop
                ' the loop over the rest. The function returns True in every path.
                Try
                    oMtBar.Delete()
                Catch
                    Err.Clear()
                End Try
            Next
        Catch
            Err.Clear()
        End Try
        Return True
    End Function

#End Region
#End Region

#Region "Application addin/addon"
    Friend Function f_Application_ApplicationAddIn_Vault() As ApplicationAddIn

        Try
            ' Stores the result in the shared _addInHost field, which the activate and deactivate
            ' helpers read.
            _addInHost = f_Application_Plugin(S_Get_Vault_AddIn_Name)
            Return _addInHost
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function
    Friend Sub Deactivate_Vault()

        ' HasVaultAddIn fills _addInHost on first use. The Activated check keeps an already
        ' inactive add-in from being deactivated again.
        If Not HasVaultAddIn() Then Exit Sub
        Try
            If _addInHost.Activated Then _addInHost.Deactivate()
        Catch
            Err.Clear()
        End Try

    End Sub
    Friend Sub activate_Vault()

        If Not HasVaultAddIn() Then Exit Sub
        Try
            If _addInHost.Activated = False Then _addInHost.Activate()
        Catch
            Err.Clear()
        End Try

    End Sub
    ''' <summary>
    ''' Retries the lookup on every call while _addInHost is still Nothing. After a successful
    ''' lookup, the cached value is reused.
    ''' </summary>
    Private Function HasVaultAddIn() As Boolean
        If _addInHost Is Nothing Then f_Application_ApplicationAddIn_Vault()
        If _addInHost IsNot Nothing Then Return True
        Return False
    End Function

#End Region

#Region "Transaction"

#Region "Create"
    Friend Function f_App_TransactionManager() As Inventor.TransactionManager
        Try
            Return g_inventorApplication.TransactionManager
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The description combines _messageTitle, the ACTION resource text and oDisName. When Opened
    ''' is True, the transaction is started for a document open and oTDoc is ignored. Otherwise it
    ''' is started for oTDoc. The result comes back through oTransaction.
    ''' </summary>
    Friend Sub S_Start_Transaction(ByRef oTransaction As Transaction, Opened As Boolean, oDisName As String, Optional oTDoc As Document = Nothing)
        Dim OpenedIsTrue As Boolean = True
        Dim oActivePluginName As String = f_Active_Plug_in_DisplayName()
        Dim sStartText As String = _messageTitle & My.Resources.ACTION & oDisName
        Select Case Opened
            Case OpenedIsTrue
                StartDocumentOpenTransaction(oTransaction, sStartText)
            Case Else
                StartDocumentTransaction(oTransaction, oTDoc, sStartText)
        End Select
    End Sub
    Friend Function f_Transaction_CurrentTransaction() As Transaction
        Try
            Return f_App_TransactionManager.CurrentTransaction
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' When starting fails, oTransaction was never assigned, and S_End_Transaction leaves the
    ''' caller holding Nothing.
    ''' </summary>
    Private Sub StartDocumentOpenTransaction(ByRef oTransaction As Transaction, oText As String)
        Try
            oTransaction = f_App_TransactionManager.StartTransactionForDocumentOpen(oText)
        Catch
            Err.Clear()
            S_End_Transaction(oTransaction)
        End Try
    End Sub
    Private Sub StartDocumentTransaction(ByRef oTransaction As Transaction, oTDoc As Document, oText As String)
        Try
            oTransaction = f_App_TransactionManager.StartTransaction(oTDoc, oText)
        Catch
            Err.Clear()
            S_End_Transaction(oTransaction)
        End Try
    End Sub
#End Region

#Region "End | Undo | Abort"
    ''' <summary>
    ''' The Finally block clears the caller's reference even when End throws, so a failed
    ''' transaction is not ended twice through the same variable.
    ''' </summary>
    Friend Sub S_End_Transaction(ByRef oTransaction As Transaction)
        Try
            If Not oTransaction Is Nothing Then oTransaction.End()
        Catch
            Err.Clear()
        Finally
            oTransaction = Nothing
        End Try
    End Sub
    Friend Sub S_Transaction_Undo()
        Try
            f_App_TransactionManager.UndoTransaction()
        Catch
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Abort discards the transaction's changes. As with ending, the caller's reference is reset to
    ''' Nothing whether or not Abort succeeds.
    ''' </summary>
    Friend Sub S_Transaction_Abort(ByRef oTransaction As Transaction)
        Try
            If Not oTransaction Is Nothing Then oTransaction.Abort()
        Catch
            Err.Clear()
        Finally
            oTransaction = Nothing
        End Try
    End Sub
#End Region

#Region "Check is Open"
    ''' <summary>
    ''' Returns Nothing from an Integer function, which yields 0, so a null or failing transaction
    ''' counts as having no children.
    ''' </summary>
    Friend Function f_Transaction_No_of_Childs(oTrans As Transaction) As Integer
        Try
            Return oTrans.ChildTransactions.Count
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A transaction with no child transactions is aborted, so an empty entry is not left behind.
    ''' Otherwise it is ended. When the count fails, it reads as 0 and the transaction is aborted.
    ''' </summary>
    Friend Sub S_Transaction_NoChanges_are_Done(ByRef oTrans As Transaction)
        Try
            If f_Transaction_No_of_Childs(oTrans) < 1 Then
                S_Transaction_Abort(oTrans)
            Else
                S_End_Transaction(oTrans)
            End If
        Catch
            Err.Clear()
            S_End_Transaction(oTrans)
        End Try
    End Sub

    ''' <summary>
    ''' Repeatedly takes the current transaction and closes it, at most oMax times (32 by default).
    ''' It stops early once none is open. A transaction that can neither end nor abort may be met
    ''' again on each pass, and oMax bounds that loop. With oMax at 0 or below, nothing runs.
    ''' </summary>
    Friend Sub S_Transaction_DrainOpen(Optional oMax As Integer = 32)
        Try
            For i As Integer = 0 To oMax - 1
                Dim t = f_Transaction_CurrentTransaction()
                If t Is Nothing Then Exit For
                Dim ended As Boolean = False
                ' 1) End it (best for TransactionManager tracking)
                Try
                    t.End()
                    ended = True
                Catch
                    Err.Clear()
                End Try
                ' 2) If ending failed, abort it so TM can pop/rollback nesting
                If Not ended Then
                    Try
                        t.Abort()
                    Catch
                        Err.Clear()
                    End Try
                End If
            Next
        Catch
            Err.Clear()
        End Try
    End Sub
#End Region



#End Region

#Region "DesignProject"
    Friend Function f_App_DesignProjectManager() As DesignProjectManager
        Try
            Return g_inventorApplication.DesignProjectManager
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Active_Project() As DesignProject
        Try
            ' Unlike most wrappers here, the Catch returns Nothing without calling Err.Clear.
            Return f_App_DesignProjectManager.ActiveDesignProject
        Catch
            Return Nothing
        End Try
    End Function
    Friend Function f_Active_Project_IsVault() As Boolean
        Try
            ' Asks f_Project_ProjectType with Nothing and a mode of -1 cast to MultiUserModeEnum,
            ' then compares the integer result with 36357. Any exception falls through to False.
            If CInt(f_Project_ProjectType(Nothing, CType(-1, MultiUserModeEnum))) = 36357 Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

End Class
