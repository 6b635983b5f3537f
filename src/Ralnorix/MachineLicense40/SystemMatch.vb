' Decides whether a set of identifiers gathered from the current machine belongs to the same
' system as a stored set, for both installation and demo checks. Callers can register a matcher
' object per application under a lower-cased name. CheckInstallationMatch and CheckDemoMatch try
' that matcher first, then one registered under a fallback key, and only when neither exists run
' one of three built-in algorithms chosen by BuiltInMatchAlgorithms. Each built-in algorithm first
' runs CheckExact twice, once as a hard veto and once as a quick accept. Otherwise it counts equal
' identifiers per component name through CheckWeighted and CheckFewItemsLessDiff. The shared
' registry is the only state and is read and written under a lock, while DefaultSystemMatchCaller
' hands the built-in algorithms to registered ISystemMatch2 matchers.
Namespace Ralnorix.MachineLicense40
Public Class SystemMatch

    ''' <summary>
    ''' Shared by every caller, this maps a lower-cased application name to a matcher object that is
    ''' later cast to ISystemMatch2 or ISystemMatch.
    ''' </summary>
    Private Shared s_MatchFunctions As New System.Collections.Hashtable()

    ''' <summary>
    ''' Keys are lowered with ToLower both here and on lookup, so names differing only in case share
    ''' one entry. A Nothing ApplicationName throws from ToLower.
    ''' </summary>
    Public Shared Sub RegisterMatchProcess(ByVal ApplicationName As String, ByVal MatchFunctions As Object)
        SyncLock s_MatchFunctions.SyncRoot
            ' The old entry is removed first because Hashtable.Add throws on a duplicate key, so
            ' passing Nothing as MatchFunctions simply unregisters the application.
            If s_MatchFunctions.Contains(ApplicationName.ToLower) Then
                s_MatchFunctions.Remove(ApplicationName.ToLower)
            End If
            If MatchFunctions IsNot Nothing Then
                s_MatchFunctions.Add(ApplicationName.ToLower, MatchFunctions)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A matcher registered for AppName wins, then one registered under the fallback key from
    ''' StringTable, and only otherwise does the chosen built-in algorithm run. An unrecognised
    ''' algorithm value gives False.
    ''' </summary>
    Friend Shared Function CheckInstallationMatch(ByVal AppName As String, ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, _
                                                   ByVal a_MatchAlgorithm As BuiltInMatchAlgorithms, ByVal a_DataEntryTypes As DataEntryTypes) As Boolean
        ' See if the match functions are overridden for this application.
        SyncLock s_MatchFunctions.SyncRoot
            Dim MatchFunction As Object
            ' The registered matcher runs while the registry lock is held, so concurrent checks
            ' and registrations wait until it returns.
            If s_MatchFunctions.Contains(AppName.ToLower) Then

                MatchFunction = s_MatchFunctions(AppName.ToLower)

                Try
                    ' ISystemMatch2 matchers also receive a DefaultSystemMatchCaller, which lets
                    ' them defer to the built-in algorithms, along with the data entry types. Any
                    ' other object is cast to ISystemMatch, and one implementing neither raises
                    ' InvalidCastException.
                    If TypeOf (MatchFunction) Is ISystemMatch2 Then
                        Return CType(MatchFunction, ISystemMatch2).CheckInstallationMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, a_DataEntryTypes)
                    Else
                        Return CType(MatchFunction, ISystemMatch).CheckInstallationMatch(Identifiers, ExistingEntries)
                    End If
                Catch ex As Exception
                    Throw ex
                End Try

            ElseIf s_MatchFunctions.Contains(StringTable.ajz(14797)) Then

                MatchFunction = s_MatchFunctions(StringTable.ajz(14797))

                Try
                    If TypeOf (MatchFunction) Is ISystemMatch2 Then
                        Return CType(MatchFunction, ISystemMatch2).CheckInstallationMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, a_DataEntryTypes)
                    Else
                        Return CType(MatchFunction, ISystemMatch).CheckInstallationMatch(Identifiers, ExistingEntries)
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        End SyncLock

        ' Reached only when nothing is registered for the application or under the fallback key.
        Select Case a_MatchAlgorithm
            Case BuiltInMatchAlgorithms.originalloose
                Return CheckInstallationOriginalLoose(Identifiers, ExistingEntries)

            Case BuiltInMatchAlgorithms.newdefault
                Return CheckInstallationDefault(Identifiers, ExistingEntries)

            Case BuiltInMatchAlgorithms.tight
                Return CheckInstallationTight(Identifiers, ExistingEntries)

            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Uses the same lookup order as CheckInstallationMatch but with its own fallback key and the
    ''' Demo variants of the matcher and algorithms.
    ''' </summary>
    Friend Shared Function CheckDemoMatch(ByVal AppName As String, ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, _
                                          ByVal a_MatchAlgorithm As BuiltInMatchAlgorithms, ByVal a_DataEntryTypes As DataEntryTypes) As Boolean
        SyncLock s_MatchFunctions
            ' See if the match functions are overridden for this application.
            Dim MatchFunction As Object
            If s_MatchFunctions.Contains(AppName.ToLower) Then

                MatchFunction = s_MatchFunctions(AppName.ToLower)

                Try
                    If TypeOf (MatchFunction) Is ISystemMatch2 Then
                        Return CType(MatchFunction, ISystemMatch2).CheckDemoMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, a_DataEntryTypes)
                    Else
                        Return CType(MatchFunction, ISystemMatch).CheckDemoMatch(Identifiers, ExistingEntries)
                    End If
                Catch ex As Exception
                    Throw ex
                End Try

            ElseIf s_MatchFunctions.Contains(StringTable.ajz(14837)) Then

                MatchFunction = s_MatchFunctions(StringTable.ajz(14837))

                Try
                    If TypeOf (MatchFunction) Is ISystemMatch2 Then
                        Return CType(MatchFunction, ISystemMatch2).CheckDemoMatch(Identifiers, ExistingEntries, New DefaultSystemMatchCaller, a_DataEntryTypes)
                    Else
                        Return CType(MatchFunction, ISystemMatch).CheckDemoMatch(Identifiers, ExistingEntries)
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        End SyncLock

        Try
            Select Case a_MatchAlgorithm
                Case BuiltInMatchAlgorithms.originalloose
                    Return CheckDemoOriginalLoose(Identifiers, ExistingEntries)

                Case BuiltInMatchAlgorithms.newdefault
                    Return CheckDemoDefault(Identifiers, ExistingEntries)

                Case BuiltInMatchAlgorithms.tight
                    Return CheckDemoTight(Identifiers, ExistingEntries)

                ' An algorithm value outside the three known ones accepts the demo match, the
                ' opposite of the installation check.
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ' Compare the identifiers of two systems for an exact match.
    Private Shared Function CheckExact(ByVal dataCurrent() As SystemIdentifierInfo, ByVal dataExisting() As SystemIdentifierInfo, ByVal a_RequireComponent As Boolean) As Boolean

        ' With a_RequireComponent True this acts as a veto: it returns False once an entry whose
        ' name ends in the first suffix has no equal entry in dataExisting, and True once one such
        ' entry does. With False it is an accept test that succeeds only when an entry ending in
        ' the second suffix, or the cross-name value check below, finds a partner. On empty
        ' dataCurrent it returns a_RequireComponent.
        For Each itemExisting As SystemIdentifierInfo In dataCurrent
            Dim ComponentName = itemExisting.Name

            If (a_RequireComponent AndAlso ComponentName.EndsWith(StringTable.ajz(14845))) OrElse _
               (Not a_RequireComponent AndAlso ComponentName.EndsWith(StringTable.ajz(14826))) Then

                For Each itemCurrent As SystemIdentifierInfo In dataExisting
                    ' Only the first qualifying entry decides, because a match returns True at
                    ' once and later entries with the same suffix are never examined.
                    If itemExisting.Equals(itemCurrent) Then
                        Return True
                    End If
                Next

                If a_RequireComponent Then
                    ' if this computer has the component as well, this is a fail
                    Return False
                End If
            End If

            ' An entry with this name also matches an existing entry of a different name when
            ' their Value fields are equal. This runs in both modes, so it can return True before
            ' a later required entry is checked.
            If ComponentName = StringTable.ajz(14615) Then
                ' Loop through id list and try another way.
                For Each id As SystemIdentifierInfo In dataExisting
                    If id.Name = StringTable.ajz(14601) AndAlso itemExisting.Value = id.Value Then
                        Return True
                    End If
                Next
            End If

        Next

        ' No entry decided the outcome, so the veto passes and the accept test fails.
        Return a_RequireComponent

    End Function

    ' Return true if the machine identifying name ends in something that makes it 
    ' dangerous to use to match computers.
    Private Shared Function IsDangerousMatchComponent(ByVal svcName As String) As Boolean

        ' Entries with either suffix are left out of CheckFewItemsLessDiff and out of the loose
        ' per-entry comparisons.
        Return (svcName.EndsWith(StringTable.ajz(14645)) OrElse svcName.EndsWith(StringTable.ajz(14626)))
    End Function

    ''' <summary>
    ''' Every current/existing pair with the given name is tested, so duplicate entries can push x
    ''' above either list's size. The ByRef count receives x only on the final path, and the -1 and
    ''' early 1 returns leave the caller's value untouched.
    ''' </summary>
    Private Shared Function CheckWeighted(ByVal service As String, ByVal MachineIdentifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, Optional ByRef NumIPAddresses As Integer = 0) As Integer

        ' return -1 if neither side has the component
        ' return 0 if no match
        ' return positive number of matched components if match found
        Dim CurrentIdentifiers As New List(Of SystemIdentifierInfo)
        Dim ExistingIdentifiers As New List(Of SystemIdentifierInfo)

        ' Find all the current identifiers (discovered on this PC)
        For Each id As SystemIdentifierInfo In MachineIdentifiers
            If id.Name = service Then
                CurrentIdentifiers.Add(id)
            End If
        Next

        ' Find all the existing identifiers
        For Each serverSide As SystemIdentifierInfo In ExistingEntries
            If serverSide.Name = service Then
                ExistingIdentifiers.Add(serverSide)
            End If
        Next

        If CurrentIdentifiers.Count = 0 AndAlso ExistingIdentifiers.Count = 0 Then
            Return -1
        End If
        Dim x As Integer = 0
        For Each id As SystemIdentifierInfo In CurrentIdentifiers
            For Each serverSide As SystemIdentifierInfo In ExistingIdentifiers
                If id.Equals(serverSide) Then x = x + 1
            Next
        Next

        ' x now contains the total number of entries matched
        ' if only one component given, return true. (We are done)
        If (CurrentIdentifiers.Count = 1 OrElse ExistingIdentifiers.Count = 1) Then
            ' With a single entry on either side, one equal pair is conclusive.
            If x = 1 Then Return 1
        End If

        ' pick the smaller set's count for total count
        Dim count As Integer
        count = CurrentIdentifiers.Count
        If ExistingIdentifiers.Count < count Then count = ExistingIdentifiers.Count
        ' The threshold is one less than the smaller list. With 3 current and 4 existing entries
        ' the count is 2, so x = 2 returns 2 and x = 1 returns 0. With 2 and 2 the count is 1, so
        ' one pair is enough.
        count = count - 1

        NumIPAddresses = x
        ' When x is 0 the result is 0 on either branch, so a positive result always means at least
        ' one equal pair.
        If x >= count Then
            Return x
        End If

        ' not enough matched components found
        Return 0
    End Function

    ' Count the component types that match between the two systems and
    ' check that enough of them do.
    Private Shared Function CheckFewItemsLessDiff(ByVal minCount As Integer, ByVal MachineIdentifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean

        Dim matchedCount As Integer
        Dim ComponentsPresent As Integer = 0

        ' make sure we only count each type once
        Dim mySftwrIds As New List(Of String)

        ' Component names come only from MachineIdentifiers, de-duplicated and without dangerous
        ' names or the two excluded StringTable names. ExistingEntries is consulted only through
        ' CheckWeighted.
        For Each id As SystemIdentifierInfo In MachineIdentifiers
            Dim isDangerous As Boolean = IsDangerousMatchComponent(id.Name)

            If Not isDangerous Then
                If id.Name <> StringTable.ajz(14639) AndAlso id.Name <> StringTable.ajz(14672) AndAlso Not mySftwrIds.Contains(id.Name) Then
                    mySftwrIds.Add(id.Name)
                End If
            End If
        Next

        ' minCount is capped at the number of distinct names and then raised by each name beyond
        ' three. For example, minCount 2 with 5 names needs 4 matching names, and minCount 3 with
        ' 2 names needs both. With no usable names the target is 0 and the result is True.
        If minCount > mySftwrIds.Count Then minCount = mySftwrIds.Count

        If mySftwrIds.Count <= 3 Then
            ' Since there are so few items, just check that the required number passes
        Else
            ' Require more of the items to match
            minCount = minCount + (mySftwrIds.Count - 3)
        End If

        For Each component As String In mySftwrIds
            ' A name counts once if CheckWeighted finds enough equal pairs for it, and names found
            ' only on the existing side are never counted.
            If (CheckWeighted(component, MachineIdentifiers, ExistingEntries, matchedCount) > 0) Then ComponentsPresent = ComponentsPresent + 1
        Next

        If ComponentsPresent >= minCount Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' After the CheckExact veto and accept steps, a single equal pair suffices, as long as the
    ''' current-side entry's name is not dangerous.
    ''' </summary>
    Private Shared Function CheckInstallationOriginalLoose(ByVal ClientMachineIds As SystemIdentifierInfo(), ByVal MachineIds As SystemIdentifierInfo()) As Boolean

        If Not CheckExact(ClientMachineIds, MachineIds, True) Then
            Return False
        End If
        If CheckExact(ClientMachineIds, MachineIds, False) Then
            Return True
        End If

        ' Simple yes/no check of whether any single identifier of one
        ' set is in the other
        For Each item As SystemIdentifierInfo In ClientMachineIds
            If Not IsDangerousMatchComponent(item.Name) Then
                For Each Item2 As SystemIdentifierInfo In MachineIds
                    If item.Equals(Item2) Then
                        Return True
                    End If
                Next
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' After the CheckExact steps, a positive CheckWeighted result for either of two StringTable
    ''' names accepts at once.
    ''' </summary>
    Private Shared Function CheckInstallationDefault(ByVal ClientMachineIds As SystemIdentifierInfo(), ByVal MachineIds As SystemIdentifierInfo()) As Boolean

        Dim firstCount As Integer
        Dim secondCount As Integer

        If Not CheckExact(ClientMachineIds, MachineIds, True) Then
            Return False
        End If
        If CheckExact(ClientMachineIds, MachineIds, False) Then
            Return True
        End If

        ' The two computers are not exact matches. Now try the difficult route to see if they match
        Dim firstMatch As Integer = CheckWeighted(StringTable.ajz(14681), ClientMachineIds, MachineIds, firstCount)
        If firstMatch >= 1 Then
            Return True
        End If

        Dim secondMatch As Integer = CheckWeighted(StringTable.ajz(14658), ClientMachineIds, MachineIds, secondCount)
        If secondMatch >= 1 Then
            Return True
        End If

        ' firstCount and secondCount stay 0 unless CheckWeighted reached its final path, so this
        ' runs only when some pairs for those names matched but fewer than its threshold.
        ' CheckFewItemsLessDiff then needs at least two matching names, or more when over three
        ' names exist.
        If firstCount > 0 OrElse secondCount > 0 Then
            Return CheckFewItemsLessDiff(2, ClientMachineIds, MachineIds)
        End If

        Return False
    End Function

    Private Shared Function CheckDemoDefault(ByVal clientMachineIds As SystemIdentifierInfo(), ByVal MachineIds As SystemIdentifierInfo()) As Boolean

        If Not CheckExact(clientMachineIds, MachineIds, True) Then
            Return False
        End If
        If CheckExact(clientMachineIds, MachineIds, False) Then
            Return True
        End If

        Dim firstMatch As Integer = CheckWeighted(StringTable.ajz(14667), clientMachineIds, MachineIds)
        Dim secondMatch As Integer = CheckWeighted(StringTable.ajz(14668), clientMachineIds, MachineIds)
        Dim result As Boolean = False

        ' Both being -1 means neither side has either name, so the decision rests on the other
        ' components with a stricter base of three.
        If firstMatch < 0 AndAlso secondMatch < 0 Then
            Return CheckFewItemsLessDiff(3, clientMachineIds, MachineIds)
        End If

        If secondMatch > 0 AndAlso firstMatch > 0 Then
            Return True
        End If

        ' Exactly one positive result asks for at least two matching names. Both 0, or a 0 with a
        ' -1, leaves the result False.
        If secondMatch > 0 OrElse firstMatch > 0 Then
            result = CheckFewItemsLessDiff(2, clientMachineIds, MachineIds)
        End If

        Return result
    End Function


    Private Shared Function CheckDemoOriginalLoose(ByVal clientMachineIds As SystemIdentifierInfo(), ByVal MachineIds As SystemIdentifierInfo()) As Boolean

        If Not CheckExact(clientMachineIds, MachineIds, True) Then
            Return False
        End If
        If CheckExact(clientMachineIds, MachineIds, False) Then
            Return True
        End If

        ' Every identifier on the other system must be present here
        Dim foundMatch As Boolean = False

        ' The direction is reversed from the installation version: each non-dangerous entry in
        ' MachineIds needs an equal entry among clientMachineIds. Extra client entries do not
        ' matter, and an empty MachineIds passes.
        For Each item As SystemIdentifierInfo In MachineIds
            If IsDangerousMatchComponent(item.Name) Then Continue For

            For Each Item2 As SystemIdentifierInfo In clientMachineIds
                If Item2.Equals(item) Then
                    foundMatch = True
                    Exit For
                End If
            Next

            If Not foundMatch Then
                Return False
            End If

            ' The reset makes each stored entry find its own partner.
            foundMatch = False
        Next

        Return True
    End Function

    Private Shared Function CheckInstallationTight(ByVal ClientMachineIds As SystemIdentifierInfo(), ByVal MachineIds As SystemIdentifierInfo()) As Boolean

        Dim cpuCount As Integer
        Dim moreCount As Integer

        If Not CheckExact(ClientMachineIds, MachineIds, True) Then
            Return False
        End If
        If CheckExact(ClientMachineIds, MachineIds, False) Then
            Return True
        End If

        ' The two computers are not exact matches. Now try the difficult route to see if they match
        Dim serverMatchCPU As Integer = CheckWeighted(StringTable.ajz(14709), ClientMachineIds, MachineIds, cpuCount)
        Dim serverMatchMore As Integer = CheckWeighted(StringTable.ajz(14718), ClientMachineIds, MachineIds, moreCount)

        ' Both names must match for an outright accept.
        If serverMatchMore >= 1 AndAlso serverMatchCPU >= 1 Then
            Return True
        End If

        ' A result of 0 or more means at least one side has one of the names, which includes one
        ' name matching while the other is absent. Only when both are -1 does the check fail
        ' without a fallback.
        If serverMatchCPU >= 0 OrElse serverMatchMore >= 0 Then
            ' neither component is conclusive, so see if the other components match
            Return CheckFewItemsLessDiff(2, ClientMachineIds, MachineIds)
        End If

        Return False
    End Function

    Private Shared Function CheckDemoTight(ByVal clientMachineIds As SystemIdentifierInfo(), ByVal MachineIds As SystemIdentifierInfo()) As Boolean

        If Not CheckExact(clientMachineIds, MachineIds, True) Then
            Return False
        End If
        If CheckExact(clientMachineIds, MachineIds, False) Then
            Return True
        End If

        ' The two computers are not exact matches. Now try the difficult route to see if they match
        Dim serverMatchCPU As Integer = CheckWeighted(StringTable.ajz(14695), clientMachineIds, MachineIds)
        Dim serverMatchMore As Integer = CheckWeighted(StringTable.ajz(14696), clientMachineIds, MachineIds)
        Dim result As Boolean = False

        If serverMatchCPU < 0 AndAlso serverMatchMore < 0 Then
            Return CheckFewItemsLessDiff(3, clientMachineIds, MachineIds)
        End If

        If serverMatchMore > 0 AndAlso serverMatchCPU > 0 Then
            Return True
        End If

        ' This follows the shape of CheckDemoDefault, but a single positive name needs only a base
        ' of one other matching name. With 5 usable names the target becomes 1 + 2 = 3.
        If serverMatchMore > 0 OrElse serverMatchCPU > 0 Then
            result = CheckFewItemsLessDiff(1, clientMachineIds, MachineIds)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Passed to ISystemMatch2 matchers so a custom matcher can call the built-in algorithms. Each
    ''' method forwards straight to one private shared algorithm without touching the registry, so
    ''' it never calls back into a registered matcher.
    ''' </summary>
    Public Class DefaultSystemMatchCaller
        Implements IDefaultSystemMatchers

        Public Function DefaultDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.DefaultDemoMatch
            Return CheckDemoDefault(Identifiers, ExistingEntries)
        End Function

        Public Function DefaultInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.DefaultInstallationMatch
            Return CheckInstallationDefault(Identifiers, ExistingEntries)
        End Function

        Public Function OriginalDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.OriginalDemoMatch
            Return CheckDemoOriginalLoose(Identifiers, ExistingEntries)
        End Function

        Public Function OriginalInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.OriginalInstallationMatch
            Return CheckInstallationOriginalLoose(Identifiers, ExistingEntries)
        End Function

        Public Function TightDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.TightDemoMatch
            Return CheckDemoTight(Identifiers, ExistingEntries)
        End Function

        Public Function TightInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements IDefaultSystemMatchers.TightInstallationMatch
            Return CheckInstallationTight(Identifiers, ExistingEntries)
        End Function
    End Class
End Class
End Namespace
