Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports TALMEBEX.Data
Imports TALMEBEX.Shell
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

''' <summary>
''' The program started as Sub Main starts it, over a copy of the shipped data whose December
''' 2026 benefit period is moved to the current month, with the chosen mode and staff member.
''' </summary>
Friend NotInheritable Class TestProgram
    Implements IDisposable

    Public Const Clerk As String = "5a1f0c3e-0000-4000-8000-000000000001"
    Public Const Viewer As String = "5a1f0c3e-0000-4000-8000-000000000002"

    ''' <summary>
    ''' Each instance gets its own temp folder because the GUID in "N" format has 32 hex digits and
    ''' no hyphens; Dispose deletes the folder and everything in it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rf-" & Guid.NewGuid().ToString("N"))
    Public Window As MainWindow
    Public Data As ClinicData

    ''' <param name="delivery">"FI" (paper) or "EBT".</param>
    ''' <param name="ebtMethod">"Online" or "Smart Card".</param>
    Public Sub New(Optional ByVal delivery As String = "FI", Optional ByVal ebtMethod As String = "Online",
                   Optional ByVal staff As String = Clerk, Optional ByVal runMode As String = "TEST", Optional ByVal disconnected As Boolean = False)
        Directory.CreateDirectory(Folder)
        Dim doc As XDocument = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClinicData.xml"))
        ' Month distance from December 2026 to the current month, for example (2027 - 2026) * 12 +
        ' 3 - 12 = 3 in March 2027, and 0 in December 2026; it is negative before that.
        Dim months As Integer = (Date.Today.Year - 2026) * 12 + Date.Today.Month - 12
        ' Only attribute values that are exactly yyyy-MM-dd are shifted, so date-times and other
        ' text stay as they are; ToList finishes the query before any value is rewritten.
        For Each attribute As XAttribute In doc.Descendants().Attributes().Where(Function(a) Regex.IsMatch(a.Value, "^\d{4}-\d{2}-\d{2}$")).ToList()
            ' AddMonths clamps to the end of the target month, so 2026-12-31 shifted by 2 becomes
            ' 2027-02-28.
            attribute.Value = Date.Parse(attribute.Value).AddMonths(months).ToString("yyyy-MM-dd")
        Next
        SetParameter(doc, "System.FoodBenefitDeliveryMethod", delivery)
        SetParameter(doc, "EBT.EBTDeliveryMethod", ebtMethod)
        SetParameter(doc, "System.RunOnlineEBTMode", runMode)
        ' The edited copy must be on disk before Restart, because Restart loads the program's data
        ' from DataFile.
        doc.Save(DataFile)
        ' File.Copy throws if the target exists; the folder is new, so the first copy succeeds.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EBTBalances.xml"), BalanceFile)
        Restart(staff, disconnected)
    End Sub

    Public ReadOnly Property DataFile As String
        Get
            Return Path.Combine(Folder, "ClinicData.xml")
        End Get
    End Property

    Public ReadOnly Property BalanceFile As String
        Get
            Return Path.Combine(Folder, "EBTBalances.xml")
        End Get
    End Property

    ''' <summary>
    ''' Closes the program if it runs and starts it again over the data file.
    ''' </summary>
    Public Sub Restart(Optional ByVal staff As String = Clerk, Optional ByVal disconnected As Boolean = False)
        ' The old window is closed first so only one window is bound to the data at a time.
        If Window IsNot Nothing Then Window.Close()
        ' Data is read again from disk, so in-memory changes that were not saved are lost; a test
        ' that checks persistence saves before it calls Restart.
        Data = ClinicData.Load(DataFile)
        Window = Shell.Program.Start(Data, New StandIns.SignInService(New Guid(staff), disconnected, False), BalanceFile)
        Window.Show()
        ' Runs the queued window messages so that layout and binding have settled before the test
        ' reads controls.
        Application.DoEvents()
    End Sub

    Private Shared Sub SetParameter(ByVal doc As XDocument, ByVal name As String, ByVal value As String)
        ' Single throws unless exactly one parameter has that Name, so a misspelt parameter fails
        ' the setup instead of being ignored.
        doc.Descendants("cSystemParameter").Single(Function(p) p.@Name = name).@CharacterValue = value
    End Sub

    Public Function Find(Of T As Control)(ByVal name As String) As T
        ' The search covers nested controls (True); Single throws unless exactly one control has
        ' the name, and CType throws if it is not a T.
        Return CType(Window.Controls.Find(name, True).Single(), T)
    End Function

    Public ReadOnly Property Grid As WICDataGridView
        Get
            Return Find(Of WICDataGridView)("grdReturnedFormula")
        End Get
    End Property

    Public ReadOnly Property AddButton As Button
        Get
            Return Find(Of Button)("btnAddRow")
        End Get
    End Property

    Public ReadOnly Property RemoveButton As Button
        Get
            Return Find(Of Button)("btnRemoveRow")
        End Get
    End Property

    Public ReadOnly Property Messages As List(Of String)
        Get
            ' Returns a snapshot of the list box items at the moment of the call; later messages
            ' are not in it.
            Return Find(Of ListBox)("lstMessages").Items.Cast(Of String)().ToList()
        End Get
    End Property

    Public ReadOnly Property Household As cIncomeFamily
        Get
            ' Always the first income family of the first benefit family in the loaded data.
            Return Data.BenefitFamilyDataset.cBenefitFamilyList(0).cIncomeFamilyList(0)
        End Get
    End Property

    Public ReadOnly Property Participant(ByVal firstName As String) As cParticipant
        Get
            ' Throws when no participant, or more than one, has that first name.
            Return Data.BenefitFamilyDataset.cBenefitFamilyList(0).cParticipantList.Single(Function(p) p.FirstName = firstName)
        End Get
    End Property

    ''' <summary>
    ''' Moves the participant navigator as the user does, only while it is on.
    ''' </summary>
    Public Sub MoveTo(ByVal firstName As String)
        Dim navigator As BindingNavigator = Window.Controls.Find("bngPrimary", True).Cast(Of BindingNavigator).SingleOrDefault()
        ' Fails instead of moving, so a test notices when a user could not reach the participant.
        If Not navigator.Enabled Then Throw New InvalidOperationException("The participant navigator is off.")
        Dim source As BindingSource = navigator.BindingSource
        ' Setting Position makes the navigator's binding source current on that participant
        ' object, and controls bound to it follow.
        source.Position = source.IndexOf(Participant(firstName))
        Application.DoEvents()
    End Sub

    Public Function Cell(ByVal row As Integer, ByVal column As String) As Object
        ' FormattedValue is the text the grid shows after formatting, not the stored value.
        Return Grid.Rows(row).Cells(column).FormattedValue
    End Function

    ''' <summary>
    ''' Types a value into a cell's editor and leaves the cell, or presses the given key there.
    ''' </summary>
    Public Sub TypeInto(ByVal row As Integer, ByVal column As String, ByVal text As String, Optional ByVal key As Keys = Keys.None)
        Grid.CurrentCell = Grid.Rows(row).Cells(column)
        ' True selects the editor's whole text, so the new text replaces it.
        Grid.BeginEdit(True)
        Grid.EditingControl.Text = text
        If key = Keys.None Then
            ' EndEdit commits the text through the grid's parsing and validation, as leaving the
            ' cell would.
            Grid.EndEdit()
        Else
            ' ProcessDialogKey is not public, so it is reached through reflection; Invoke
            ' dispatches to the grid's override, which handles a key such as Enter or Tab as a
            ' real key press would.
            GetType(Control).GetMethod("ProcessDialogKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Grid, {key})
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Presses a key in the open editor; True when the editor refuses it.
    ''' </summary>
    Public Function KeyRefused(ByVal key As Char) As Boolean
        ' Needs an open editor, for example after TypeInto's BeginEdit; Handled comes back True
        ' when a KeyPress handler refused the character.
        Dim press As New KeyPressEventArgs(key)
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Grid.EditingControl, {press})
        Return press.Handled
    End Function

    ''' <summary>
    ''' Chooses an item in a combo box cell's editor and leaves the cell.
    ''' </summary>
    Public Sub Choose(ByVal row As Integer, ByVal column As String, ByVal value As Object)
        Grid.CurrentCell = Grid.Rows(row).Cells(column)
        Grid.BeginEdit(True)
        ' SelectedValue is matched against the combo box's value member, so value must be of that
        ' member's type.
        CType(Grid.EditingControl, ComboBox).SelectedValue = value
        Grid.EndEdit()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Clicks a button that asks for confirmation and answers the question.
    ''' </summary>
    Public Sub ClickAndAnswer(ByVal button As Button, ByVal answer As String)
        ' The timer is started before the click because PerformClick does not return while the
        ' confirmation form is open; the timer's ticks still run in that form's message loop and
        ' poll every 200 ms.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       ' Removing "&" lets the answer "Yes" match a button shown
                                       ' as "&Yes" with an access key.
                                       Dim reply As Button = form.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                                       If reply IsNot Nothing Then
                                           ' Stopped before the click so the reply is pressed only
                                           ' once.
                                           timer.Stop()
                                           reply.PerformClick()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        button.PerformClick()
        ' If no form with a matching button appeared, the click returns anyway and the timer is
        ' simply released.
        timer.Dispose()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Window IsNot Nothing Then Window.Close()
        ' True deletes the folder together with the data and balance files copied into it.
        Directory.Delete(Folder, True)
    End Sub

End Class
