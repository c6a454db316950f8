using System;

using Dundas.Charting.Wizard;

namespace Dundas.Charting.Wizard.WinControl.Utilities
{
    /// <summary>
    /// This custom attribute class allows you to
    /// mark individual properties or entire objects
    /// with an explicit visibility demand. A serializer
    /// can read this attribute and choose not to serialize
    /// an object or property based on this attribute.
    /// </summary>
    /// <example>	  
	///	  /// // The Bar property will not be serialized
    ///   [SerializationVisibilityAttribute(SerializationVisibility.Hidden)]
    ///   public bool Bar{
    ///	     get{
    ///        return true;
    ///	     }
    ///	     set{
    ///        // code
    ///	     }
    ///	   }
    /// </example>
	[AttributeUsage(AttributeTargets.All)]
    public sealed class SerializationVisibilityAttribute : System.Attribute
    {
		/// <summary>
		/// Internal data.
		/// </summary>
		private SerializationVisibility _visibility = SerializationVisibility.Attribute;

        /// <summary>
        /// This custom attribute class allows you to
        /// mark individual properties or entire objects
        /// with an explicit visibility demand. A serializer
        /// can read this attribute and choose not to serialize
        /// an object or property based on this attribute.
        /// Constructor
        /// </summary>
        /// <param name="visibility">Serialization visibility</param>
		public
		 SerializationVisibilityAttribute(SerializationVisibility visibility)
		{	
			// Copy parameter
			this._visibility = visibility;
		}


		/// <summary>
		/// Serialization visibility flag
		/// </summary>
		public SerializationVisibility Visibility
		{
			// Any SerializationVisibility value is accepted and returned unchanged; the field
			// starts as Attribute but the constructor always overwrites it.
			get
			{
				// A serializer reads this value through reflection; changing it after the
				// attribute is obtained affects only that instance.
				return this._visibility;
			}
			set
			{
				// The setter lets code that holds this attribute instance change what a serializer
				// later reads from it, without a new declaration.
				this._visibility = value;
			}
		}

	}
}
