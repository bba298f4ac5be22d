namespace TalsaRen.Model
{
	/// <summary>
	/// The ContactExternal fields a saved or advanced search can filter on, by name.
	/// </summary>
	public enum ContactExternalSearchFields
	{
		JobTitle,
		Department,
		Company,
		Location,
		Office,
		DisplayName,
		FirstName,
		LastName,
		SipAddress,
		EmailAddress,
		WorkPhone,
		MobilePhone
	}
}
