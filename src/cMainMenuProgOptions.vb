''' <summary>
''' Supplies the main menu option list. Each entry pairs a keypad number with a label and the
''' eOptions value the caller acts on.
''' </summary>
Public Class cMainMenuProgOptions
#Region "New Code"
    ''' <summary>
    ''' Callers compare against the numeric values stored in each list item, so renumbering or
    ''' inserting a member changes which action a stored item triggers. Apart from eNone, each value
    ''' equals the keypad number shown for it. For example, eSalesMode = 4 is listed as "4".
    ''' </summary>
    Public Enum eOptions
        ''' <summary>
        ''' eNone is never added to either list, so it can stand for "no option chosen".
        ''' </summary>
        eNone = 0
        ''' <summary>
        ''' Values 1 to 9 are the action entries, and each is listed under a worded label, such as
        ''' eTurnOff under "Shutdown". Matching on the label text would therefore not find the enum
        ''' name.
        ''' </summary>
        eRemoteAssistance = 1
        eClockOnClockOff = 2
        eBreakInBreakOut = 3
        eSalesMode = 4
        eReportsMode = 5
        eProgramMode = 6
        eLockTerminal = 7
        eExit = 8
        eTurnOff = 9
        ''' <summary>
        ''' The digit keys are offset by ten, so the digit shown equals the value minus 10. For
        ''' example, eKey_7 = 17 appears with the label "7", and eKey_0 = 10 leaves zero free for
        ''' eNone.
        ''' </summary>
        eKey_0 = 10
        eKey_1 = 11
        eKey_2 = 12
        eKey_3 = 13
        eKey_4 = 14
        eKey_5 = 15
        eKey_6 = 16
        eKey_7 = 17
        eKey_8 = 18
        eKey_9 = 19
        ''' <summary>
        ''' eKey_Clear and eKey_OK continue the run at 20 and 21, directly after eKey_9 = 19, so the
        ''' twelve keypad keys occupy the unbroken range 10 to 21.
        ''' </summary>
        eKey_Clear = 20
        eKey_OK = 21
        ''' <summary>
        ''' From 22 on the entries carry worded labels again, like the first nine.
        ''' </summary>
        eTextWindow = 22
        eHelpInfo = 23
        ''' <summary>
        ''' The largest value, 24, equals the number of entries each overload adds. An option
        ''' appended here would take 25 and needs a matching entry in both InitListView overloads.
        ''' </summary>
        eAccessTeamviewer = 24
    End Enum
    ''' <summary>
    ''' Fills a ListBoxEx with all 24 menu options in keypad order. The shown body always returns
    ''' True.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean


        ' "Purpose To initialize the listView"
        With objView
            ' BeginUpdate and EndUpdate bracket the adds so the control redraws once instead of
            ' after each of the 24 items. Every BeginUpdate needs its matching EndUpdate.
            .BeginUpdate()
            ' Clearing first makes repeated calls replace the list rather than append a second
            ' copy of every entry.
            .Items.Clear()
            ' Column 1 holds the keypad number, column 2 the label, and ItemData the eOptions
            ' value. The caller should act on ItemData, not on the label, because labels differ
            ' from the enum names.
            Dim objListItem As New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                ' Column 1 receives an Integer here, whereas the ListView overload stores the same
                ' number as the String "1". Code that reads the number back must allow for the
                ' type each control holds.
                .Item(1, 1) = 1
                .Item(2, 1) = "Remote Assistance"
                ' Each entry gets a different eOptions value, so ItemData alone tells the caller
                ' which entry was picked. Two entries sharing a value could not be told apart.
                .ItemData = eOptions.eRemoteAssistance
            End With
            ' The order of these Add calls is the order the entries are built in, so a new entry
            ' placed out of numeric sequence would break the run of numbers 1 to 24.
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 2
                .Item(2, 1) = "ClockOn / Off"
                .ItemData = eOptions.eClockOnClockOff
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 3
                .Item(2, 1) = "Break In / Out"
                .ItemData = eOptions.eBreakInBreakOut
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 4
                .Item(2, 1) = "Sales Mode"
                .ItemData = eOptions.eSalesMode
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 5
                .Item(2, 1) = "Reports Mode"
                .ItemData = eOptions.eReportsMode
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 6
                .Item(2, 1) = "Program Mode"
                .ItemData = eOptions.eProgramMode
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 7
                .Item(2, 1) = "Lock Terminal"
                .ItemData = eOptions.eLockTerminal
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 8
                .Item(2, 1) = "Exit"
                .ItemData = eOptions.eExit
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 9
                ' The label "Shutdown" is paired with eTurnOff, not with eExit on the entry above,
                ' so these two adjacent end-of-session choices reach the caller as different
                ' values.
                .Item(2, 1) = "Shutdown"
                .ItemData = eOptions.eTurnOff
            End With
            .Items.Add(objListItem)

            ' From here the keypad number and the label no longer match. Entry 10 is the "0" key,
            ' 11 is the "1" key, and so on up to 19 for "9".
            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 10
                .Item(2, 1) = "0"
                .ItemData = eOptions.eKey_0
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 11
                .Item(2, 1) = "1"
                .ItemData = eOptions.eKey_1
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 12
                .Item(2, 1) = "2"
                .ItemData = eOptions.eKey_2
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 13
                .Item(2, 1) = "3"
                .ItemData = eOptions.eKey_3
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 14
                .Item(2, 1) = "4"
                .ItemData = eOptions.eKey_4
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 15
                .Item(2, 1) = "5"
                .ItemData = eOptions.eKey_5
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 16
                .Item(2, 1) = "6"
                .ItemData = eOptions.eKey_6
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 17
                .Item(2, 1) = "7"
                .ItemData = eOptions.eKey_7
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 18
                .Item(2, 1) = "8"
                .ItemData = eOptions.eKey_8
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 19
                .Item(2, 1) = "9"
                .ItemData = eOptions.eKey_9
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                ' Column 1 continues at 20 after 19, but this entry is not a digit, so the
                ' minus-ten relation between number and label stops here.
                .Item(1, 1) = 20
                .Item(2, 1) = "Clear"
                .ItemData = eOptions.eKey_Clear
            End With
            .Items.Add(objListItem)

            ' This entry is labelled "Logon" but carries eKey_OK, so code that reacts to it must
            ' test for eKey_OK.
            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 21
                .Item(2, 1) = "Logon"
                ' Column 1 and ItemData both hold 21 here, so number and value still agree even
                ' though the label does not match the enum name.
                .ItemData = eOptions.eKey_OK
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                ' From entry 22 the labels are words again, and the number in column 1 has no
                ' relation to the label text.
                .Item(1, 1) = 22
                .Item(2, 1) = "Text Window"
                .ItemData = eOptions.eTextWindow
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 23
                .Item(2, 1) = "Help Info"
                .ItemData = eOptions.eHelpInfo
            End With
            .Items.Add(objListItem)

            objListItem = New CustomControl.ListBoxEx.ListBoxExItem
            With objListItem
                .Item(1, 1) = 24
                ' This final entry brings the list to 24 entries, the same as the largest eOptions
                ' value, so every enum value except eNone has exactly one entry.
                .Item(2, 1) = "Access Teamviewer"
                .ItemData = eOptions.eAccessTeamviewer
            End With
            .Items.Add(objListItem)

            .EndUpdate()
        End With

        ' This is the only Return, so the result carries no information. Any failure inside the
        ' adds surfaces as an exception rather than as False.
        Return True
    End Function
#End Region

#Region "OldCode"
    ' "Purpose To initialize the listView"
    Public Sub InitListView(ByVal objView As ListView)
        ' Builds the same 24 entries for a standard ListView. Both overloads must be kept in step,
        ' or the two screens show different menus.
        With objView
            ' This overload is chosen when the argument is a ListView rather than a ListBoxEx.
            ' Unlike the Function above, it returns nothing, and it uses the same BeginUpdate and
            ' EndUpdate pairing.
            .BeginUpdate()
            ' Items.Clear removes rows but leaves the ListView's columns. This method adds no
            ' columns, so the caller must already have at least two for the label in the first
            ' subitem to show in Details view.
            .Items.Clear()
            ' Text is the keypad number, the first subitem the label, and Tag the eOptions value,
            ' matching columns 1, 2 and ItemData of the ListBoxEx version.
            Dim objListItem As New ListViewItem
            With objListItem
                ' Text is the String "1", not a number, so sorting or comparing on this column
                ' works on text. For example, "10" sorts before "2".
                .Text = "1"
                ' A ListViewItem already holds its Text as SubItems(0), so this Add places the
                ' label at SubItems(1).
                .SubItems.Add("Remote Assistance")
                ' Tag is typed Object, so the enum value is boxed. A reader should convert it back
                ' with CType(item.Tag, eOptions) before comparing it with eOptions members.
                .Tag = eOptions.eRemoteAssistance
            End With
            ' ListView.Items.Add appends to the end, so each row's index is its keypad number
            ' minus one. For example, Sales Mode, number 4, sits at index 3.
            .Items.Add(objListItem)

            ' A new ListViewItem is needed for each row because the previous one now belongs to
            ' this ListView. Adding the same instance again raises an ArgumentException instead of
            ' creating a second row.
            objListItem = New ListViewItem
            With objListItem
                .Text = "2"
                .SubItems.Add("ClockOn / Off")
                .Tag = eOptions.eClockOnClockOff
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "3"
                .SubItems.Add("Break In / Out")
                .Tag = eOptions.eBreakInBreakOut
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "4"
                .SubItems.Add("Sales Mode")
                .Tag = eOptions.eSalesMode
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "5"
                .SubItems.Add("Reports Mode")
                .Tag = eOptions.eReportsMode
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "6"
                .SubItems.Add("Program Mode")
                .Tag = eOptions.eProgramMode
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "7"
                .SubItems.Add("Lock Terminal")
                .Tag = eOptions.eLockTerminal
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "8"
                .SubItems.Add("Exit")
                .Tag = eOptions.eExit
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "9"
                ' As in the ListBoxEx version, the "Shutdown" row carries eTurnOff, and the "Exit"
                ' row above carries eExit.
                .SubItems.Add("Shutdown")
                .Tag = eOptions.eTurnOff
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                ' From here Text no longer matches the label: Text "10" sits beside subitem "0",
                ' and Text "19" will sit beside "9".
                .Text = "10"
                .SubItems.Add("0")
                .Tag = eOptions.eKey_0
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "11"
                .SubItems.Add("1")
                .Tag = eOptions.eKey_1
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "12"
                .SubItems.Add("2")
                .Tag = eOptions.eKey_2
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "13"
                .SubItems.Add("3")
                .Tag = eOptions.eKey_3
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "14"
                .SubItems.Add("4")
                .Tag = eOptions.eKey_4
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "15"
                .SubItems.Add("5")
                .Tag = eOptions.eKey_5
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "16"
                .SubItems.Add("6")
                .Tag = eOptions.eKey_6
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "17"
                .SubItems.Add("7")
                .Tag = eOptions.eKey_7
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "18"
                .SubItems.Add("8")
                .Tag = eOptions.eKey_8
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "19"
                .SubItems.Add("9")
                .Tag = eOptions.eKey_9
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "20"
                .SubItems.Add("Clear")
                .Tag = eOptions.eKey_Clear
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "21"
                ' The "Logon" row carries eKey_OK here too, keeping the two overloads in step.
                .SubItems.Add("Logon")
                .Tag = eOptions.eKey_OK
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "22"
                .SubItems.Add("Text Window")
                .Tag = eOptions.eTextWindow
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                .Text = "23"
                .SubItems.Add("Help Info")
                .Tag = eOptions.eHelpInfo
            End With
            .Items.Add(objListItem)

            objListItem = New ListViewItem
            With objListItem
                ' Text "24" marks the last row, after which the ListView holds 24 rows numbered 1
                ' to 24 with no gaps.
                .Text = "24"
                .SubItems.Add("Access Teamviewer")
                .Tag = eOptions.eAccessTeamviewer
            End With
            .Items.Add(objListItem)

            ' EndUpdate closes the BeginUpdate above once all 24 rows are in place, so the
            ' ListView repaints a single time.
            .EndUpdate()
        End With
    End Sub
#End Region

End Class
