using System;

namespace EvbeDex.Common.Attributes
{
	/// <summary>
	/// Describes a web service, web method or result member in the services documentation.
	/// </summary>
	[AttributeUsage(AttributeTargets.All, AllowMultiple = false, Inherited = true)]
	public sealed class WebServiceDescriptionAttribute : Attribute
	{
		public WebServiceDescriptionAttribute(string description)
		{
			Description = description;
		}

		public string Description { get; private set; }
	}

	/// <summary>
	/// Describes one input parameter of a web method in the services documentation.
	/// </summary>
	[AttributeUsage(AttributeTargets.Method, AllowMultiple = true, Inherited = true)]
	public sealed class WebMethodInputAttribute : Attribute
	{
		public WebMethodInputAttribute(string name, string description)
		{
			Name = name;
			Description = description;
		}

		public string Name { get; private set; }

		public string Description { get; private set; }
	}

	/// <summary>
	/// Leaves a web service or web method out of the services documentation.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
	public sealed class WebServiceNoDocumentAttribute : Attribute
	{
	}
}
