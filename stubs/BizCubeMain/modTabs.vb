' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' modTabs: the tabs of a page module, from tblMainTabs (Module, TabKey, TabName, Url, Disabled, Js, Css,
' DispOrder) and their access rows in tblMainTabAC (Module, TabKey, GroupName, RoleName).

Namespace BizCubeMain

    Public Module modTabs

        ''' <summary>
        ''' Fills DT with the tabs (TabKey, TabName, Url, Disabled, Js, Css) of module ModuleType.SubType that have an
        ''' access row for every item (empty GroupName) or for this one: for ModuleType "Group", Key is the GroupID
        ''' and its group name is matched; otherwise Key itself. Disabled tabs are left out unless IncludeDisabled.
        ''' Returns the number of tabs.
        ''' </summary>
        Public Function GetTabs(ByRef DT As DataTable, ByVal ModuleType As String, ByVal SubType As String, ByVal Key As Object,
                                Optional ByVal IncludeDisabled As Boolean = True, Optional ByRef ErrMsg As String = "") As Integer
            Try
                Dim itemName As String
                If String.Equals(ModuleType, "Group", StringComparison.OrdinalIgnoreCase) Then
                    itemName = CStr(If(Scalar("SELECT GroupName FROM tblCtcGroups WHERE GroupID=@Key", "@Key", modData.NZInt(Key)), ""))
                Else
                    itemName = CStr(If(Key, ""))
                End If
                DT = Table("SELECT DISTINCT MT.TabKey, MT.TabName, MT.Url, MT.Disabled, MT.Js, MT.Css, MT.DispOrder FROM tblMainTabs MT" &
                           " INNER JOIN tblMainTabAC AC ON AC.Module=MT.Module AND AC.TabKey=MT.TabKey" &
                           " WHERE MT.Module=@Module AND (ISNULL(AC.GroupName,'')='' OR AC.GroupName=@Item)" &
                           If(IncludeDisabled, "", " AND ISNULL(MT.Disabled,0)=0") &
                           " ORDER BY MT.DispOrder, MT.TabKey",
                           "@Module", ModuleType & "." & SubType, "@Item", itemName)
                Return DT.Rows.Count
            Catch ex As Exception
                ErrMsg &= "Tabs error: " & ex.Message & "<br>"
                If DT Is Nothing Then DT = New DataTable
                Return 0
            End Try
        End Function

    End Module

End Namespace

Namespace ZenmeRiaMain

    ''' <summary>The same tab list under the name the older pages import.</summary>
    Public Module modTabs

        Public Function GetTabs(ByRef DT As DataTable, ByVal ModuleType As String, ByVal SubType As String, ByVal Key As Object,
                                Optional ByVal IncludeDisabled As Boolean = True, Optional ByRef ErrMsg As String = "") As Integer
            Return BizCubeMain.modTabs.GetTabs(DT, ModuleType, SubType, Key, IncludeDisabled, ErrMsg)
        End Function

    End Module

End Namespace
