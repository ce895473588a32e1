using System.Collections;

namespace EnterpriseDT.Net.Ftp.Pro
{
	/// <summary>
	/// Holds information about the distinguished name
	/// </summary>
	public class DistinguishedName
	{
		/// <summary>
		/// Creates a new DistinguishedName instance
		/// </summary>
		/// <param name="distinguishedName">The encapsulated distinguished name</param>
		internal DistinguishedName(EnterpriseDT.Mentalis.Security.Certificates.DistinguishedName distinguishedName)
		{
			// Filled once here and never changed afterwards, so the values stay fixed for the life
			// of the instance.
			nameParts = new Hashtable();

			// When the same OID occurs more than once, the later value overwrites the earlier one,
			// so only the last occurrence is kept.
			for (int i = 0; i < distinguishedName.Count; i++)
				nameParts[distinguishedName[i].ObjectID] = distinguishedName[i].Value;
		}

		
		/// <summary>
		/// Gets the value associated with a specific object identifier (OID)
		/// </summary>
		public string this[string oid]
		{
			get
			{
				// Returns null when the name has no part with this OID, so every named property
				// below can be null.
				return (string)nameParts[oid];
			}
		}

		/// <summary>
		/// Gets the common name for this certificate
		/// </summary>
		public string CommonName
		{
			get
			{
				return this[COMMON_NAME_OID];
			}
		}

		/// <summary>
		/// Gets the name of the organization to which the certificate
		/// was issued
		/// </summary>
		public string OrganizationName
		{
			get
			{
				return this[ORG_OID];
			}
		}

		/// <summary>
		/// Gets the name of the unit within the organization to which
		/// the certificate was issued
		/// </summary>
		public string OrganizationalUnitName
		{
			get
			{
				return this[ORGUNIT_OID];
			}
		}

		/// <summary>
		/// Gets the street address
		/// </summary>
		public string StreetAddress
		{
			get
			{
				return this[STREET_OID];
			}
		}

		/// <summary>
		/// Gets the name of the locality
		/// </summary>
		public string LocalityName
		{
			get
			{
				return this[LOCALITY_OID];
			}
		}

		/// <summary>
		/// Gets the state or province name
		/// </summary>
		public string StateOrProvinceName
		{
			get
			{
				return this[STATE_OID];
			}
		}

		/// <summary>
		/// Gets the country for which this certificate was issued
		/// </summary>
		public string CountryName
		{
			get
			{
				return this[COUNTRY_OID];
			}
		}
	
		/// <summary>
		/// Returns the common name.
		/// </summary>
		/// <returns>The common name</returns>
		public override string ToString()
		{
			// May return null when the certificate name has no common name part.
			return CommonName;
		}

		/// <summary>
		/// These are the standard X.500 attribute type OIDs used as keys into nameParts; they must
		/// match the ObjectID strings the wrapped name reports exactly.
		/// </summary>
		private const string COMMON_NAME_OID	= "2.5.4.3";
		private const string ORG_OID			= "2.5.4.10";
		private const string ORGUNIT_OID		= "2.5.4.11";
		private const string STATE_OID			= "2.5.4.8";
		private const string LOCALITY_OID		= "2.5.4.7";
		private const string COUNTRY_OID		= "2.5.4.6";
		private const string STREET_OID			= "2.5.4.9";

		private Hashtable nameParts;
	}
}
