' Wraps everyday List, Dictionary, enum and BindingSource operations so that no failure reaches
' the caller: every method except the multi-rule sort catches its own exception and reports it as
' False, Nothing, -1, an empty collection or the untouched input. Many helpers take Object and
' resolve Add, Contains, Count or Clear by late binding. Several helpers call
' f_List_CheckListIsNothingOrEmpty or f_List_CheckListIsNothing first, so an empty input can
' return Nothing or False without ever being a failure.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Friend Class InventorHelpers
#Region "CodeFilter"
#Region "Generic List"
#Region "List Operations"
    ''' <summary>
    ''' With the check on, an item already present is skipped and the result is False, the same
    ''' result as an exception, so callers cannot tell a duplicate from an error.
    ''' </summary>
    Friend Function f_List_Add(ByRef oTList As Object, ByVal oItem As Object, Optional oContainsCheck As Boolean = True) As Boolean
        Try
            If oContainsCheck Then
                If oTList.Contains(oItem) = False Then
                    oTList.Add(oItem)
                    Return True
                Else
                    Return False
                End If
            Else
                oTList.Add(oItem)
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False

    End Function
    Friend Function f_List_AddRange(Of TTarget)(ByRef oTList As List(Of TTarget), ByVal oCollection As IEnumerable(Of TTarget)) As Boolean
        Try
            oTList.AddRange(oCollection)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Late-bound overload for lists whose element type is not known; the target must have an
    ''' AddRange member that accepts the sequence.
    ''' </summary>
    Friend Function f_List_AddRange(ByRef oTList As Object, ByVal oCollection As System.Collections.IEnumerable) As Boolean
        Try
            oTList.AddRange(oCollection)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' An empty or Nothing list makes Last throw, so the result is the default of T, which for
    ''' value types such as Integer is 0, not Nothing.
    ''' </summary>
    Friend Function f_List_Last(Of T)(ByVal oList As List(Of T)) As T
        Try
            Return oList.Last()
        Catch ex As Exception
            Err.Clear()
        End Try
        Return Nothing

    End Function
    Friend Function f_List_Insert(Of TTarget)(ByRef oTList As List(Of TTarget), oIndex As Integer, oItem As TTarget) As Boolean
        Try
            oTList.Insert(oIndex, oItem)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Intersect yields distinct elements in the order of listA, for example {1,2,2,3} with {2,3,4}
    ''' gives {2,3}.
    ''' </summary>
    Friend Function f_List_Intersect(Of T)(ByVal listA As IEnumerable(Of T), ByVal listB As IEnumerable(Of T)) As List(Of T)
        Try
            If listA Is Nothing OrElse listB Is Nothing Then Return New List(Of T)

            Return listA.Intersect(listB).ToList()
        Catch
            Return New List(Of T)
        End Try
    End Function
    ''' <summary>
    ''' Aggregate seeds with the first inner list, so a single inner list comes back as is,
    ''' duplicates included, while two or more lists give distinct common items, for example
    ''' {1,2},{2,3},{2} gives {2}; a Nothing inner list ends in the empty result.
    ''' </summary>
    Friend Function f_List_Intersect_GetMutualFromMany(Of T)(oNestedList As IEnumerable(Of IEnumerable(Of T))) As List(Of T)
        Try
            If oNestedList Is Nothing OrElse Not oNestedList.Any Then Return New List(Of T)

            Return oNestedList.Aggregate(Function(current, nextList)
                                             Return current.Intersect(nextList)
                                         End Function).ToList()
        Catch
            Return New List(Of T)
        End Try
    End Function
    ''' <summary>
    ''' Count is late bound, so an object without a Count member ends in the Catch and counts as not
    ''' empty.
    ''' </summary>
    Friend Function f_List_CheckListIsNothingOrEmpty(oTlist As Object) As Boolean
        Try
            If oTlist Is Nothing OrElse oTlist.Count < 1 Then Return True
        Catch
            Err.Clear()
        End Try
        Return False

    End Function
    Friend Function f_List_CheckListIsNothing(oTlist As Object) As Boolean
        Try
            If oTlist Is Nothing Then Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' A Nothing list passed ByRef is replaced with the list from f_List_CreateNewList; an existing
    ''' list, even an empty one, is left as it is.
    ''' </summary>
    Friend Function f_List_ReturnUsableList(Of T)(ByRef oTlist As List(Of T)) As Boolean
        Try
            If f_List_CheckListIsNothing(oTlist) = False Then Return True
            oTlist = f_List_CreateNewList(Of T)()
            Return True
        Catch
            Err.Clear()
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Each element goes through implicit conversion to TTarget, so one element that does not
    ''' convert makes the whole result Nothing rather than a partial list.
    ''' </summary>
    Friend Function f_List_ConvertObjectCollectionToList(Of TTarget)(oBjColl As Object) As List(Of TTarget)

        Try
            Dim oReturnList As New List(Of TTarget)
            For Each oItem In oBjColl
                oReturnList.Add(oItem)
            Next
            Return oReturnList

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_List_ConvertListToListOfObjects(oTlist As Object) As List(Of Object)
        Try
            Return f_List_ConvertList(Of Object)(oTlist)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' ToList forces the deferred Cast inside the Try, so a bad element or a Nothing source is
    ''' caught here and gives Nothing.
    ''' </summary>
    Friend Function f_List_ConvertList(Of TTarget)(source As System.Collections.IEnumerable) As List(Of TTarget)

        Try
            Return source.Cast(Of TTarget).ToList
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_List_Clear_listOfObject(ByRef oTList As List(Of Object)) As Boolean

        Try
            Return f_List_Clear_UsingTarget(Of Object)(oTList)

        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' False also comes back for a list that is Nothing or already empty, so False does not by
    ''' itself mean Clear failed.
    ''' </summary>
    Friend Function f_List_Clear_UsingTarget(Of TTarget)(ByRef oTList As List(Of TTarget)) As Boolean

        Try
            If f_List_CheckListIsNothingOrEmpty(oTList) = True Then Return False
            oTList.Clear()
            Return True

        Catch
            Err.Clear()
        End Try
        Return False

    End Function
    Friend Function f_List_Clear(ByRef oTList As Object) As Boolean

        Try
            If f_List_CheckListIsNothingOrEmpty(oTList) = True Then Return False
            oTList.Clear()
            Return True

        Catch
            Err.Clear()
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Shallow copy: the new list holds the same element references; a Nothing source makes
    ''' AddRange throw and gives Nothing.
    ''' </summary>
    Friend Function f_List_CopyListToAnotherList(Of T)(ByVal sourceList As List(Of T)) As List(Of T)
        Try
            Dim oList As New List(Of T)
            oList.AddRange(sourceList)

            Return oList

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' An empty source returns Nothing rather than an empty list, and f_List_Dictionary_GetKeys
    ''' inherits this.
    ''' </summary>
    Friend Function f_List_Where(Of T)(ByVal source As IEnumerable(Of T), ByVal condition As Func(Of T, Boolean)) As List(Of T)
        Try
            If f_List_CheckListIsNothingOrEmpty(source) Then Return Nothing
            Return source.Where(condition).ToList

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' -1 means either no match or a failure such as a Nothing source, the same value FindIndex
    ''' gives for no match.
    ''' </summary>
    Friend Function f_List_FindIndex(Of T)(source As List(Of T), ByVal Match As Predicate(Of T)) As Integer
        Try
            Return source.FindIndex(Match)



        Catch
            Err.Clear()
        End Try
        Return -1

    End Function
    ''' <summary>
    ''' Remove drops only the first equal element per entry, so a value listed twice in
    ''' oListToRemove removes two occurrences; a failed Remove is swallowed and the loop goes on.
    ''' </summary>
    Friend Function f_List_RemoveItems(Of T)(ByRef oListToBeremovedFrom As List(Of T), oListToRemove As List(Of T)) As Boolean
        Try
            If f_List_CheckListIsNothingOrEmpty(oListToRemove) = True Then Return False

            S_App_UserInterfaceManager_DoEvents()
            For Each oItem In oListToRemove
                S_App_UserInterfaceManager_DoEvents()
                Try
                    oListToBeremovedFrom.Remove(oItem)
                Catch
                    Err.Clear()
                End Try
            Next
            Return True

        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Passing Nothing leaves the current DataSource in place; the returned value is whatever
    ''' DataSource is after the call.
    ''' </summary>
    Private Function SetBindingDataSource(ByRef bs As BindingSource, ByVal oDataToBind As Object) As Object

        Try

            If oDataToBind IsNot Nothing Then
                bs.DataSource = oDataToBind
            End If
            Return bs.DataSource
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function ClearBindingSource(ByRef bs As BindingSource) As Boolean

        Try
            bs.Clear()

            Return True
        Catch
            Err.Clear()
        End Try
        Return False

    End Function


    Friend Function f_List_GetEnumList(Of T)() As List(Of T)
        Try
            ' GetValues fails for a T that is not an enum, which gives Nothing.
            Return [Enum].GetValues(GetType(T)).Cast(Of T)().ToList()

        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function
    Friend Function f_List_SelectMany(Of T)(oNestedList As IEnumerable(Of IEnumerable(Of T))) As List(Of T)
        Try

            If oNestedList Is Nothing Then Return New List(Of T)

            ' The identity selector flattens the inner lists in order; a Nothing inner list makes
            ' the result empty.
            Return oNestedList.SelectMany(Function(x)
                                              Return x

                                          End Function).ToList()

        Catch
            Return New List(Of T)
        End Try
    End Function
    ''' <summary>
    ''' No Try here, so a selector that throws reaches the caller; a Nothing or empty source or rule
    ''' list returns the same source instance unsorted.
    ''' </summary>
    Friend Function f_List_Sort_Universal(Of T)(source As List(Of T), oRules As List(Of SortRule(Of T))) As List(Of T)
        If f_List_CheckListIsNothingOrEmpty(source) = True OrElse f_List_CheckListIsNothingOrEmpty(oRules) = True Then Return source
        Dim oOrdered As IOrderedEnumerable(Of T) = Nothing
        For i As Integer = 0 To oRules.Count - 1
            Dim oRule As SortRule(Of T) = oRules.Item(i)


            ' The first rule sets the primary order and each later rule only breaks ties through
            ' ThenBy, for example rules Name ascending then Size descending sort by name and order
            ' equal names by size from largest to smallest.
            If i = 0 Then
                If Not oRule.IsAsscending Then
                    oOrdered = source.OrderByDescending(oRule.Selector)
                Else
                    oOrdered = source.OrderBy(oRule.Selector)
                End If
            Else
                If Not oRule.IsAsscending Then
                    oOrdered = oOrdered.ThenByDescending(oRule.Selector)
                Else
                    oOrdered = oOrdered.ThenBy(oRule.Selector)
                End If
            End If

        Next

        ' oOrdered is always set here, since at least one rule exists and rule 0 is always applied
        ' first.
        Return oOrdered.ToList()

    End Function

    ''' <summary>
    ''' Nothing or empty input gives a new empty list, while a failing key selector or comparer
    ''' returns the original list unsorted.
    ''' </summary>
    Friend Function f_List_OrderBy(Of T, TKey)(oTList As List(Of T),
                                keySelector As Func(Of T, TKey),
                                Optional bDescending As Boolean = False,
                                Optional oComparer As IComparer(Of TKey) = Nothing) As List(Of T)
        Try

            If oTList Is Nothing OrElse oTList.Count = 0 Then Return New List(Of T)

            Dim oResult As IEnumerable(Of T)

            If bDescending = False Then
                oResult = If(oComparer Is Nothing, oTList.OrderBy(keySelector), oTList.OrderBy(keySelector, oComparer))
            Else
                oResult = If(oComparer Is Nothing, oTList.OrderByDescending(keySelector), oTList.OrderByDescending(keySelector, oComparer))
            End If

            ' OrderBy is deferred, so the keys are only computed inside ToList, which keeps
            ' selector exceptions within this Try.
            Return oResult.ToList()
        Catch
            Return oTList
        End Try

    End Function
#End Region
#Region "Dictionary"
    ' ============================
    ' Синхронизация Keys и Values Dictionary в два List
    ' ============================

    Friend Function f_List_Dictionary_SplitToLists(Of TKey, TValue)(oDict As Dictionary(Of TKey, TValue)) As (List(Of TKey), List(Of TValue))
        ' A Nothing dictionary gives the default tuple, whose two members are both Nothing.
        Try

            If f_List_CheckListIsNothing(oDict) = True Then Return Nothing
            ' Keys and Values of one Dictionary enumerate in the same order, so index i in both
            ' lists belongs to the same entry.
            Dim oKeys As List(Of TKey) = f_List_Dictionary_GetKeys(oDict)
            Dim oValues As List(Of TValue) = f_List_Dictionary_GetValues(oDict)
            Return (oKeys, oValues)

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Without a condition an empty dictionary yields an empty key list, but with a condition it
    ''' yields Nothing because f_List_Where treats empty input that way.
    ''' </summary>
    Friend Function f_List_Dictionary_GetKeys(Of TKey, TValue)(oDict As Dictionary(Of TKey, TValue), Optional oMatchCondition As Func(Of TKey, Boolean) = Nothing) As List(Of TKey)
        Try
            If f_List_CheckListIsNothing(oDict) = True Then Return Nothing
            Dim oAllKeys As List(Of TKey) = oDict.Keys.ToList
            If oMatchCondition Is Nothing Then Return oAllKeys
            Return f_List_Where(oAllKeys, oMatchCondition)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A duplicate or Nothing key makes Add throw, which is reported as False.
    ''' </summary>
    Friend Function f_List_Dictionary_Add(Of TKey, TValue)(ByRef oDict As Dictionary(Of TKey, TValue), oKey As TKey, oValue As TValue) As Boolean
        Try
            If f_List_CheckListIsNothing(oDict) = True Then Return False
            oDict.Add(oKey, oValue)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Keys already in oContainerList keep their existing values; a Nothing oSubstitutedList throws
    ''' in the outer Try and returns False.
    ''' </summary>
    Friend Function f_List_Dictionary_CopyFromOneListToAnother(Of TKey, TValue)(ByRef oContainerList As Dictionary(Of TKey, TValue), oSubstitutedList As Dictionary(Of TKey, TValue)) As Boolean
        Try


            For Each kvp In oSubstitutedList
                Try
                    If oContainerList.ContainsKey(kvp.Key) = False Then
                        f_List_Dictionary_Add(oContainerList, kvp.Key, kvp.Value)
                    End If
                Catch
                    Err.Clear()
                End Try
            Next
            Return True

        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_List_Dictionary_Where(Of TKey, TValue)(
                                            oDict As Dictionary(Of TKey, TValue),
                                            oCondition As Func(Of KeyValuePair(Of TKey, TValue), Boolean)
                                        ) As Dictionary(Of TKey, TValue)
        ' A Nothing dictionary returns an empty one, while a failing condition returns Nothing.
        Try
            If oDict Is Nothing Then Return New Dictionary(Of TKey, TValue)()

            ' ToDictionary builds a new dictionary with the default key comparer, not the one of
            ' oDict.
            Return oDict.
                Where(oCondition).
                ToDictionary(
                Function(kvp) kvp.Key,
                Function(kvp) kvp.Value
                )
        Catch

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A Nothing dictionary returns Nothing; an empty one returns an empty list.
    ''' </summary>
    Friend Function f_List_Dictionary_GetValues(Of TKey, TValue)(oDict As Dictionary(Of TKey, TValue)) As List(Of TValue)

        Try
            If f_List_CheckListIsNothing(oDict) = True Then Return Nothing


            Return oDict.Values.ToList

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

#End Region

#End Region
#End Region

End Class
