Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc

''' <summary>
''' Card data bound from both the public sign-up form and the staff edit form. FLname must be 6 to
''' 100 characters, PersonalID exactly 11 and the phone exactly 9 in phone format. The email is
''' optional but checked when given, and messages and labels come from resources.
''' </summary>
Public Class INcard
    <Required(ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="indicate_last__first_name"), StringLength(100, MinimumLength:=6, ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="indicate_last__first_name"), DataType(DataType.Text), Display(Name:="FLname", ResourceType:=GetType(My.Resources.LANGresource))>
    Public Property FLname As String
    <Required(ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="indicate_personal_number"), StringLength(11, MinimumLength:=11, ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="indicate_personal_number"), DataType(DataType.Currency), Display(Name:="PersonalID", ResourceType:=GetType(My.Resources.LANGresource))>
    Public Property PersonalID As String
    <Required(ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="indicate_phone"), StringLength(9, MinimumLength:=9, ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="indicate_phone"), Phone(ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="Invalid_format"), DataType(DataType.PhoneNumber), Display(Name:="Phone", ResourceType:=GetType(My.Resources.LANGresource))>
    Public Property Number As String
    <DataType(DataType.EmailAddress), EmailAddress(ErrorMessageResourceType:=GetType(My.Resources.ErrorResource), ErrorMessageResourceName:="Invalid_format"), Display(Name:="Email", ResourceType:=GetType(My.Resources.LANGresource))>
    Public Property Email As String
    ''' <summary>
    ''' id is Nothing for a new card and is the tblcard key on edit. adddate and ip are filled only
    ''' when a card is loaded from c_adddate and c_addip.
    ''' </summary>
    Public Property id As Guid?
    <Display(Name:="Accepted", ResourceType:=GetType(My.Resources.LANGresource))>
    Public Property Confirmed As Boolean
    Public Property adddate As Date?
    Public Property ip As String

End Class

''' <summary>
''' Both the code and the phone number are required, and the phone number is checked by the Phone
''' attribute.
''' </summary>
Public Class VerifyPhoneNumberViewModel

    <Required>
    <Display(Name:="Code")>
    Public Property Code As String
    <Required>
    <Phone>
    <Display(Name:="Phone Number")>
    Public Property PhoneNumber As String
End Class

''' <summary>
''' SelectedProvider holds the chosen value, and Providers supplies the options as SelectListItem
''' entries for a drop-down.
''' </summary>
Public Class ConfigureTwoFactorViewModel

    Public Property SelectedProvider As String
    Public Property Providers As ICollection(Of SelectListItem)

End Class

''' <summary>
''' Carries the card fields through the code step, plus smscode, which is the code the user types.
''' It has no validation attributes, so INcard's length and format rules are not rechecked at this
''' step.
''' </summary>
Public Class INcardsms
    Public Property FLname As String
    Public Property PersonalID As String
    Public Property Number As String
    Public Property Email As String
    Public Property smscode As String
End Class
