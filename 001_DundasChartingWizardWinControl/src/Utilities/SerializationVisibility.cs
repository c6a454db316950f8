using System;

namespace Dundas.Charting.Wizard
{
	/// <summary>
	/// Serialization visibility that SerializationVisibilityAttribute carries.
	/// </summary>
	public enum SerializationVisibility
	{
		/// <summary>
		/// The object or property is serialized (as an attribute); the attribute's default.
		/// </summary>
		Attribute,

		/// <summary>
		/// The object or property is not serialized.
		/// </summary>
		Hidden
	}
}
