/*
 * Abstract contact entity shared by the CSV and EWS contact kinds, holding name, address, phone
 * and organisation fields. Its computed and transient members are marked NotMapped, so EF Core
 * does not store them. A private string dictionary serves as a free-form property bag and is only
 * created on first write.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Linq;

namespace TalsaRen.Model
{
    public abstract class ContactExternal : Trackable
    {
		public long ContactExternalId { get; set; }

		public string DisplayName { get; set; } = null!;

		public string? FirstName { get; set; } = null!;

		public string? LastName { get; set; } = null!;

		public string? SipAddress { get; set; }

		public string? EmailAddress { get; set; }

		public string? WorkPhone { get; set; }

		public string? MobilePhone { get; set; }

		public string? JobTitle { get; set; }

		public string? Department { get; set; }

		public string? Company { get; set; }

		public string? Location { get; set; }

		public string? Office { get; set; }

		public string? AssistantName { get; set; }

		/// <summary>
		/// Returns the first of SipAddress, EmailAddress, WorkPhone and MobilePhone that is neither
		/// null nor empty. For example, null, "" and then "123" gives "123"; if all four are empty
		/// the result is null.
		/// </summary>
		[NotMapped]
		public string? LyncSipAddress =>
	        new[] { SipAddress, EmailAddress, WorkPhone, MobilePhone }.FirstOrDefault(s => !string.IsNullOrEmpty(s));

		[NotMapped]
		public bool UpToDate { get; set; } = false;

		/// <summary>
		/// True for contacts read from Exchange (GAL, public folder, personal), the kinds the contact
		/// sync keeps in step with their source.
		/// </summary>
		[NotMapped]
		public bool IsTypeCSS => this is ContactExternal_EWS;

		/// <summary>
		/// Stays null until SetPropertyValue is first called.
		/// </summary>
		private Dictionary<string, string>? propertyBag;
		public string? GetPropertyValue(string propertyName)
		{
			if (string.IsNullOrWhiteSpace(propertyName))
			{
				throw new ArgumentException("Property name cannot be empty.");
			}
			// Returns null when nothing has ever been set. Once the bag exists, an unknown name
			// makes the dictionary indexer throw KeyNotFoundException.
			return propertyBag?[propertyName];
		}
		public void SetPropertyValue(string propertyName, string propertyValue)
		{
			if (string.IsNullOrWhiteSpace(propertyName))
			{
				throw new ArgumentException("Property name cannot be empty.");
			}
			propertyBag ??= new Dictionary<string, string>();
			// Setting an existing name overwrites its earlier value.
			propertyBag[propertyName] = propertyValue;
		}
		/// <summary>
		/// Read-only view of the bag, null until the first SetPropertyValue call.
		/// </summary>
		[NotMapped]
		public IReadOnlyDictionary<string, string>? PropertyBag => propertyBag;
	}
}
