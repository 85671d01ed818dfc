Imports GaldeLio.Common5.Logging
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.Common5.CentralContactDatabase
Imports GaldeLio.Directory5.MyriadPlayoutSecurity
Imports Newtonsoft.Json

''' <summary>
''' Wraps one Contact for editing. Each setter writes the change back to the contact, and the
''' contact's own change events are passed on as ContactPropertyChanged.
''' </summary>
Public Class ContactViewModel
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

#Region "Private fields"
	Private _LastLoginEvent As EventItem
#End Region

#Region "Public properties"
	Public ReadOnly Property PasswordDisplay As String
		Get
			If String.IsNullOrWhiteSpace(_Contact?.PasswordMd5) Then
				Return ""
			Else
				' The display is always ten dots whatever is stored, so it does not reflect the
				' password length. It is empty when no hash is stored.
				Return StrDup(10, "●")
			End If
		End Get
	End Property
#End Region

#Region "Constructors"
	Sub New(ByVal theContact As Contact)
		Me.Contact = theContact
	End Sub

	''' <summary>
	''' Creates a view model for the central database record but without an existing Contact.
	''' </summary>
	''' <param name="directoryDb"></param>
	Sub New(ByVal directoryDb As DirectoryDatabase)
		' Contact is left as Nothing, so the title reads "Contact" until one is assigned.
		Me.DirectoryDatabase = directoryDb
	End Sub
#End Region

#Region "ContactPropertyChanged events"
	Public Delegate Sub ContactPropertyChangedEventHandler(ByVal sender As ContactViewModel, ByVal e As PropertyChangedEventArgs)
	Public Event ContactPropertyChanged As ContactPropertyChangedEventHandler

	''' <summary>
	''' Pass-thru handler for ContactPropertyChanged events
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub _Contact_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Contact.PropertyChanged

		' Pass this event through to any calling
		' containers
		RaiseEvent ContactPropertyChanged(Me, e)

		Select Case e.PropertyName
			Case "IsEdited"
				' Notify the window property changed so it updates the edit indicator
				NotifyPropertyChanged("WindowTitle")
			Case "PasswordMd5"
				' Update the password display field if the underlying object
				' has been modified
				NotifyPropertyChanged("PasswordDisplay")
			Case "Name", "AllowLogin"
				' Name or login changed... notify title update
				NotifyPropertyChanged("WindowTitle")
			' Either login flag changing on the contact refreshes CanChangePassword. This keeps
			' the checkbox in step when the record is changed elsewhere.
			Case "LoginCanChangePassword", "LoginMustChangePassword"
				' The user can change password checkbox has been updated
				NotifyPropertyChanged("CanChangePassword")
		End Select
	End Sub
#End Region

#Region "WindowTitle property"
	''' <summary>
	''' GETs the window title
	''' Usually sets with the contact name
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property WindowTitle As String
		Get
			Dim sTitle As String = "Contact"

			If _Contact IsNot Nothing Then
				If _Contact.AllowLogin Then sTitle = "User"
				' A Reference of 0 is treated as a record not yet saved, so it gets a placeholder
				' name instead of Name.
				If _Contact.Reference = 0 Then
					If _Contact.AllowLogin Then
						sTitle &= " - [Untitled User]"
					Else
						sTitle &= " - [Untitled Contact]"
					End If
				Else
					sTitle &= String.Format(" - [{0}]", _Contact.Name)
				End If

				' The trailing asterisk marks unsaved changes. It refreshes through the IsEdited
				' notification above.
				If _Contact.IsEdited Then sTitle &= " *"
			End If

			Return sTitle
		End Get
	End Property
#End Region

#Region "Underlying property... Contact (really class)"
	Private WithEvents _Contact As Contact

	''' <summary>
	''' GETs or SETs the contact object
	''' Raises a changed notification to update any behind bindings
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Contact As Contact
		Get
			Return _Contact
		End Get
		Set(value As Contact)
			' Only update if the new value is different
			If _Contact Is Nothing OrElse Not _Contact.Equals(value) Then
				_Contact = value
				' AccessEndLocal is set before IsAccessEndEnabled. If the previous contact had the
				' end date enabled, the AccessEndLocal setter writes to the new contact first, and
				' the enabled setter then keeps or clears that value. The default is three months
				' from local midnight today. AddMonths clamps to month end, so 30 November gives
				' 28 or 29 February.
				If _Contact IsNot Nothing Then

					' Prepares the "access to" group of controls
					If _Contact.AccessEndUtc.HasValue Then
						' The underlying object has an access end date
						' Local datetime is what the bindings use
						AccessEndLocal = (_Contact.AccessEndUtc).Value.ToLocalTime
						' Enable the ability to change it
						IsAccessEndEnabled = True
					Else
						' Default it to three months
						AccessEndLocal = (Date.Now.Date).AddMonths(3)
						' Disable the control
						IsAccessEndEnabled = False
					End If

					' Update the list of media ranges, access groups etc
					Dim dAllowedHours As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo)))) = SecurityMethods.GetAllowedHoursFromPermissions(_Contact?.PermissionsCollection)
					' The dictionary is keyed by database name, then station id, then day number.
					' It is flattened to one row per database, station and day. If there are no
					' entries, AllowedStationHours keeps the collection it already had.
					If dAllowedHours IsNot Nothing AndAlso dAllowedHours.Count > 0 Then
						Dim collDisplay As New ObservableCollection(Of AllowedStationDisplayInfo)

						' Convert the dictionary to an observable collection
						For Each kvpDatabase As KeyValuePair(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo)))) In dAllowedHours
							For Each kvpStationId As KeyValuePair(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo))) In kvpDatabase.Value
								For Each kvpDay As KeyValuePair(Of Integer, List(Of AllowedStationHoursInfo)) In kvpStationId.Value
									' StationName is given the station id as well.
									Dim disp As New AllowedStationDisplayInfo() With {.DatabaseName = kvpDatabase.Key, .StationId = kvpStationId.Key, .StationName = kvpStationId.Key, .DayNumber = kvpDay.Key}
									' A day with a null hours list still gets a row, with no hours
									' in it.
									If kvpDay.Value IsNot Nothing Then
										disp.AllowedDayHours.AddRange(kvpDay.Value)
									End If

									collDisplay.Add(disp)
								Next
							Next
						Next

						' Bind the collection
						AllowedStationHours = collDisplay
					End If
				End If

				' Notify any subscribers of property changes
				NotifyPropertyChanged("Contact")
			End If
		End Set
	End Property
#End Region

#Region "CentralDatabase propery"
	Private _DirectoryDatabase As DirectoryDatabase
	''' <summary>
	''' Sets or gets the Contact's directory database object
	''' Used to read the list of categories for the contact
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property DirectoryDatabase As DirectoryDatabase
		Get
			Return _DirectoryDatabase
		End Get
		Set(value As DirectoryDatabase)
			If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
				_DirectoryDatabase = value
				NotifyPropertyChanged("DirectoryDatabase")
			End If
		End Set
	End Property
#End Region

#Region "Category methods"
	''' <summary>
	''' Walks the category tree depth-first, so each parent comes before its children. A category
	''' with Reference -1 is not listed, but its subcategories still are.
	''' </summary>
	Friend Sub AddCategoryToList(ByVal cats As List(Of BrComboBoxItem), ByVal categoryToAdd As Category)

		' Add the current category
		If categoryToAdd.Reference > -1 Then cats.Add(New BrComboBoxItem() With {.Key = categoryToAdd.Reference, .Value = categoryToAdd.Description, .IndentLevel = categoryToAdd.IndentLevel})

		' Add any subordinate categories
		For Each catCat As Category In categoryToAdd.Categories
			AddCategoryToList(cats, catCat)
		Next

	End Sub

	Private _SelectedContactCategory As BrComboBoxItem
	''' <summary>
	''' Selecting Nothing, or selecting with no Contact set, leaves the contact's Category
	''' unchanged.
	''' </summary>
	Public Property SelectedContactCategory As BrComboBoxItem
		Get
			Return _SelectedContactCategory
		End Get
		Set(value As BrComboBoxItem)
			' Check this is actually a change
			If _SelectedContactCategory Is Nothing OrElse Not _SelectedContactCategory.Equals(value) Then

				' Set the value
				_SelectedContactCategory = value

				' Update the contact object
				If _SelectedContactCategory IsNot Nothing AndAlso _Contact IsNot Nothing Then _Contact.Category = _SelectedContactCategory.Key

				' Raise an event
				NotifyPropertyChanged("SelectedContactCategory")
			End If
		End Set
	End Property

	Private _ContactCategories As List(Of BrComboBoxItem)
	Public Property ContactCategories As List(Of BrComboBoxItem)
		Get
			Return _ContactCategories
		End Get
		Set(value As List(Of BrComboBoxItem))
			' Check this is actually a change
			If _ContactCategories Is Nothing OrElse Not _ContactCategories.Equals(value) Then
				_ContactCategories = value
				NotifyPropertyChanged("ContactCategories")
			End If
		End Set
	End Property
#End Region

#Region "CanChangePassword property"
	''' <summary>
	''' CanChangePassword property links to the LoginCanChangePassword
	''' field of the contact object
	''' Setting this property as false (unticking the box) will also reset 
	''' the LoginMustChangePassword option
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property CanChangePassword As Boolean
		Get
			If _Contact Is Nothing Then
				Return False
			Else
				Return _Contact.LoginCanChangePassword
			End If
		End Get
		Set(value As Boolean)
			' Only change if the new value is different
			If Not _Contact.LoginCanChangePassword.Equals(value) Then

				' Set the underlying value
				_Contact.LoginCanChangePassword = value

				' if the user is no longer able to change their password
				' they wont be able to change it on next login
				If Not value Then _Contact.LoginMustChangePassword = False

				' Notify changes
				NotifyPropertyChanged("CanChangePassword")
			End If
		End Set
	End Property
#End Region

#Region "LastLogin events and properties"
	Public ReadOnly Property LastLoginDateTimeDisplay As String
		Get
			If _LastLoginEvent Is Nothing Then
				Return String.Empty
			Else
				' Shown as the local time followed by the event notes in brackets, for example
				' "01/02/2020 09:00:00 (notes)".
				Return String.Format("{0} ({1})", _LastLoginEvent.EventDateUtc.ToLocalTime.ToString, _LastLoginEvent.Notes)
			End If
		End Get
	End Property
#End Region

#Region "AccessEnd property"
	''' <summary>
	''' AccessEnd optionally sets the Now + 3 months value in the 
	''' ContactCollection.ContactRecord object
	''' </summary>
	''' <remarks></remarks>
	Private _IsAccessEndEnabled As Boolean
	''' <summary>
	''' Enabling copies the current AccessEndLocal to the contact as UTC, and disabling clears it.
	''' AccessEndLocal itself is kept, so re-enabling restores the same date.
	''' </summary>
	Public Property IsAccessEndEnabled As Boolean
		Get
			Return _IsAccessEndEnabled
		End Get
		Set(value As Boolean)
			' Update only if different
			If Not _IsAccessEndEnabled.Equals(value) Then
				_IsAccessEndEnabled = value

				If _IsAccessEndEnabled Then
					_Contact.AccessEndUtc = _AccessEndLocal.ToUniversalTime()
				Else
					_Contact.AccessEndUtc = Nothing
				End If

				NotifyPropertyChanged("IsAccessEndEnabled")
			End If
		End Set
	End Property

	''' <summary>
	''' AccessEndLocal employs the Now date at the beginning of the day
	''' plus 3 months
	''' </summary>
	''' <remarks></remarks>
	Private _AccessEndLocal As Date
	Public Property AccessEndLocal As Date
		Get
			Return _AccessEndLocal
		End Get
		Set(value As Date)
			' Update only if different
			If Not _AccessEndLocal.Equals(value) Then
				_AccessEndLocal = value

				If _IsAccessEndEnabled Then
					_Contact.AccessEndUtc = _AccessEndLocal.ToUniversalTime()
				End If

				NotifyPropertyChanged("AccessEndLocal")
			End If
		End Set
	End Property
#End Region

#Region "SecurityGroups properties list"
	Private _SecurityGroups As ObservableCollection(Of SecurityGroup)
	Public Property SecurityGroups As ObservableCollection(Of SecurityGroup)
		Get
			Return _SecurityGroups
		End Get
		Set(value As ObservableCollection(Of SecurityGroup))
			' Chooses the group whose Reference matches the contact's, or else the first group.
			' That fallback goes through the SecurityGroup setter and so overwrites the contact's
			' stored group reference.
			If _SecurityGroups Is Nothing OrElse Not _SecurityGroups.Equals(value) Then
				_SecurityGroups = value

				' Get the security group object to bind to the Security Group select control
				If _SecurityGroups.Count > 0 Then

					If _Contact IsNot Nothing Then
						' Update the current security group
						Dim foundGroup As Boolean = False
						For Each cGroup As SecurityGroup In _SecurityGroups
							If cGroup.Reference = _Contact.SecurityGroup Then
								SecurityGroup = cGroup
								foundGroup = True
								Exit For
							End If
						Next

						If Not foundGroup Then SecurityGroup = _SecurityGroups(0)
					Else
						SecurityGroup = _SecurityGroups(0)
					End If
				Else
					SecurityGroup = Nothing
				End If
				NotifyPropertyChanged("SecurityGroups")
			End If
		End Set
	End Property

	Private _SecurityGroup As SecurityGroup
	Public Property SecurityGroup As SecurityGroup
		Get
			Return _SecurityGroup
		End Get
		Set(value As SecurityGroup)
			' Setting Nothing clears the selection but leaves the contact's SecurityGroup value as
			' it was.
			If _SecurityGroup Is Nothing OrElse Not _SecurityGroup.Equals(value) Then
				_SecurityGroup = value

				' Update the security reference
				If value IsNot Nothing AndAlso _Contact IsNot Nothing Then _Contact.SecurityGroup = value.Reference
				NotifyPropertyChanged("SecurityGroup")
			End If
		End Set
	End Property
#End Region

#Region "PermissionsCollection property"
	''' <summary>
	''' PermissionsCollection property links to the underlying
	''' PermissionsCollection field in the ContactCollection.ContactRecord
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property PermissionsCollection As PermissionsList
		Get
			Return _Contact.PermissionsCollection
		End Get
		Set(value As PermissionsList)
			_Contact.PermissionsCollection = value
			NotifyPropertyChanged("PermissionsCollection")
		End Set
	End Property

	''' <summary>
	''' The permission getters return the given default when the entry is absent: 4001, 5999, True
	''' and False respectively. With no PermissionsCollection, each getter returns 0 or False and
	''' each setter does nothing, without marking the contact edited.
	''' </summary>
	Public Property MyriadPlayoutMediaRangeStart As Integer
		Get
			If _Contact.PermissionsCollection Is Nothing Then Return 0
			Return _Contact.PermissionsCollection.GetPermissionData(Of Integer)(2002, DirectoryShared.MyriadPlayoutPermissionsEnum.MediaRangeStart, DirectoryShared.MYRIAD_PERSONALRANGE_START_DEFAULT)
		End Get
		Set(value As Integer)
			If _Contact.PermissionsCollection IsNot Nothing Then
				' The value is stored as text, and the setter sets IsEdited itself.
				_Contact.PermissionsCollection.SetPermissionData(2002, DirectoryShared.MyriadPlayoutPermissionsEnum.MediaRangeStart, value.ToString, "")
				_Contact.IsEdited = True
				NotifyPropertyChanged("MyriadPlayoutMediaRangeStart")
			End If
		End Set
	End Property
	Public Property MyriadPlayoutMediaRangeEnd As Integer
		Get
			If _Contact.PermissionsCollection Is Nothing Then Return 0
			Return _Contact.PermissionsCollection.GetPermissionData(Of Integer)(2002, DirectoryShared.MyriadPlayoutPermissionsEnum.MediaRangeEnd, DirectoryShared.MYRIAD_PERSONALRANGE_END_DEFAULT)
		End Get
		Set(value As Integer)
			If _Contact.PermissionsCollection IsNot Nothing Then
				_Contact.PermissionsCollection.SetPermissionData(2002, DirectoryShared.MyriadPlayoutPermissionsEnum.MediaRangeEnd, value.ToString, "")
				_Contact.IsEdited = True
				NotifyPropertyChanged("MyriadPlayoutMediaRangeEnd")
			End If
		End Set
	End Property
	Public Property MyriadPlayoutAlwaysAllowEditPersonalRange As Boolean
		Get
			If _Contact.PermissionsCollection Is Nothing Then Return False
			Return _Contact.PermissionsCollection.GetPermissionData(Of Boolean)(2002, DirectoryShared.MyriadPlayoutPermissionsEnum.AllowEditPersonalMedia, True)
		End Get
		Set(value As Boolean)
			If _Contact.PermissionsCollection IsNot Nothing Then
				_Contact.PermissionsCollection.SetPermissionData(2002, DirectoryShared.MyriadPlayoutPermissionsEnum.AllowEditPersonalMedia, value.ToString, "")
				_Contact.IsEdited = True
				NotifyPropertyChanged("MyriadPlayoutAlwaysAllowEditPersonalRange")
			End If
		End Set
	End Property
	Public Property MyriadPlayoutRestrictStationAccess As Boolean
		Get
			If _Contact.PermissionsCollection Is Nothing Then Return False
			Return _Contact.PermissionsCollection.GetPermissionData(Of Boolean)(GeneralPermissionsEnum.AllowedHoursSecurity, DirectoryShared.MyriadPlayoutPermissionsEnum.RestrictStationAccess, False)
		End Get
		Set(value As Boolean)
			If _Contact.PermissionsCollection IsNot Nothing Then
				_Contact.PermissionsCollection.SetPermissionData(GeneralPermissionsEnum.AllowedHoursSecurity, DirectoryShared.MyriadPlayoutPermissionsEnum.RestrictStationAccess, value, False)
				_Contact.IsEdited = True
				NotifyPropertyChanged("MyriadPlayoutRestrictStationAccess")
			End If
		End Set
	End Property

	Dim _AllowedStationHours As New ObservableCollection(Of MyriadPlayoutSecurity.AllowedStationDisplayInfo)
	Public Property AllowedStationHours As ObservableCollection(Of MyriadPlayoutSecurity.AllowedStationDisplayInfo)
		Get
			Return _AllowedStationHours
		End Get
		Set(value As ObservableCollection(Of MyriadPlayoutSecurity.AllowedStationDisplayInfo))
			If _AllowedStationHours Is Nothing OrElse Not _AllowedStationHours.Equals(value) Then
				_AllowedStationHours = value
				NotifyPropertyChanged("AllowedStationHours")
			End If
		End Set
	End Property

	''' <summary>
	''' Rebuilds the nested database, station, day and hours dictionary from the on-screen rows and
	''' stores it as JSON under permission 2004/202. If any step throws, the exception is swallowed
	''' and permission 2004/202 is not written.
	''' </summary>
	Public Sub UpdateAllowedStationHours()
		' Performs a conversion operation to utilise the render code
		' From the add/remove station code 
		Try
			Dim dAllowedStationHours As New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo))))

			' For each stationdisplay group, convert each item to the dictionary
			' Method tries to mimic the actions undertaken in the StationAllowed code
			' So it first checks that the dictionary path/object exists then adds or clears 
			' the daylist for each day

			For Each station As AllowedStationDisplayInfo In AllowedStationHours
				Dim dStationsThisDatabase As Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo))) = Nothing

				' Database names are upper-cased, so rows for "main" and "MAIN" end up under one
				' key.
				If Not dAllowedStationHours.TryGetValue(station.DatabaseName.ToUpper, dStationsThisDatabase) Then
					' This database has no current list so needs to be created here
					dStationsThisDatabase = New Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo)))
					dAllowedStationHours.Add(station.DatabaseName.ToUpper, dStationsThisDatabase)
				End If

				Dim dDaysThisStation As Dictionary(Of Integer, List(Of AllowedStationHoursInfo)) = Nothing
				If Not dStationsThisDatabase.TryGetValue(station.StationId, dDaysThisStation) Then
					dDaysThisStation = New Dictionary(Of Integer, List(Of AllowedStationHoursInfo))
					dStationsThisDatabase.Add(station.StationId, dDaysThisStation)
				End If

				Dim lHoursThisDay As List(Of AllowedStationHoursInfo) = Nothing
				If Not dDaysThisStation.TryGetValue(station.DayNumber, lHoursThisDay) Then
					lHoursThisDay = New List(Of AllowedStationHoursInfo)
					dDaysThisStation.Add(station.DayNumber, lHoursThisDay)
				End If

				' Clearing here means a second row for the same database, station and day replaces
				' the hours of the first rather than adding to them.
				lHoursThisDay.Clear()

				' Add the "on" hours for this day
				' This link may break with references between the copy of the data
				' and what is on-screen
				If station.AllowedDayHours.Count <> 0 Then lHoursThisDay.AddRange(station.AllowedDayHours.ToList())
			Next

			' IgnoreAndPopulate leaves members at their default value out of the stored JSON.
			Dim sHours As String = JsonConvert.SerializeObject(dAllowedStationHours, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})

			' Update the permissions
			_Contact.PermissionsCollection.SetPermissionData(GeneralPermissionsEnum.AllowedHoursSecurity, DirectoryShared.MyriadPlayoutPermissionsEnum.AllowedStationHours, sHours, "")

		Catch ex As Exception
		End Try

		' Trigger a re-reference to fix binding
		_Contact.PermissionsCollection.GetPermissionData(GeneralPermissionsEnum.AllowedHoursSecurity, DirectoryShared.MyriadPlayoutPermissionsEnum.AllowedStationHours, "")
	End Sub

#End Region

#Region "Create date and time log"
	''' <summary>
	''' Provides a display value for the create date and time
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property CreateDateLocalText As String
		Get
			' Needs Contact to be set.
			If _Contact.CreateDateUtc.HasValue Then
				Return (_Contact.CreateDateUtc).Value.ToLocalTime.ToString
			Else
				Return ""
			End If
		End Get
	End Property
#End Region

#Region "Initialise"
	''' <summary>
	''' Needs DirectoryDatabase to be set. The first constructor does not set it. The security group
	''' and category reads run side by side, and Result does not block once WhenAll has finished.
	''' </summary>
	Public Async Function InitialiseAsync(ByVal silentMode As Boolean) As Task
		' Gets the lists of security groups and categories to display
		Dim taskSecurityGroups = _DirectoryDatabase.ReadSecurityGroupsAsync(silentMode)
		Dim taskContactCategories = _DirectoryDatabase.ReadContactCategoriesAsync(silentMode)
		Await Task.WhenAll(New Task() {taskSecurityGroups, taskContactCategories})

		' Put the lists in place
		SecurityGroups = taskSecurityGroups.Result
		Dim lResultCategories = taskContactCategories.Result

		' Not using the result syntax as two calls are mapped directly
		Dim lCategories As New List(Of BrComboBoxItem)
		' Flattens the category tree into an indented combo box list.
		For Each rootCat As Category In lResultCategories
			AddCategoryToList(lCategories, rootCat)
		Next

		' Binds the categories
		ContactCategories = lCategories

		' Get the underlying item details
		' if IsNothing then set defaults
		Dim bIsContactEdited As Boolean = False
		' The edited flag is read here, after the security group is chosen but before the category
		' is, because the category setter writes back to the contact and may mark it edited. It is
		' put back at the end so picking the category during loading does not leave the record
		' showing as changed.
		If Contact IsNot Nothing Then
			bIsContactEdited = Contact.IsEdited

			' Get the underlying category
			For Each cCategory As BrComboBoxItem In lCategories
				If cCategory.Key = _Contact.Category Then
					SelectedContactCategory = cCategory
					Exit For
				End If
			Next

			' Get the record's last login and update the display field
			Dim recLastLogin As EventItem = Await _DirectoryDatabase.ReadContactLastLoginAsync(_Contact.Reference, silentMode)
			' When there is no login record, the last-login display stays empty.
			If recLastLogin IsNot Nothing Then
				' Gets and displays the last login date
				_LastLoginEvent = recLastLogin
				NotifyPropertyChanged("LastLoginDateTimeDisplay")
			End If
		End If

		' Select the first option if nothing is selected
		If SelectedContactCategory Is Nothing AndAlso ContactCategories.Count > 0 Then SelectedContactCategory = ContactCategories(0)

		' Reset the contact to unedited if appropriate
		If Contact IsNot Nothing Then Contact.IsEdited = bIsContactEdited
	End Function
#End Region


End Class
