using System;
using System.Collections;
using System.ComponentModel;

namespace Dundas.Charting.Wizard.WinControl.ToolBox
{
	/// <summary>
	/// A dictionary of CoolBarDocks.  The value is the CoolBarDock, the key is the Name property.
	/// </summary>
	[Description("Cool Bar Dock Dictionary class")]
	internal sealed class CoolBarDockDictionary : DictionaryBase
	{
		/// <summary>
		/// Constructor
		/// </summary>
		[Description("Constructor")]
		public CoolBarDockDictionary() : base()
		{
		}

		/// <summary>
		/// Lookup property providing the Value based on the Key
		/// </summary>
		[Description("The CoolBarDock with the specified name")]
		public CoolBarDock this[string name]
		{
			get
			{
				// The "as" cast yields null both for a missing name and for a stored null, so
				// callers cannot tell the two apart without Contains.
				return Dictionary[name] as CoolBarDock;
			}
			set
			{
				// Assigning through the indexer adds a new entry or replaces the existing one,
				// unlike Add, which throws on a duplicate name.
				Dictionary[name] = value;
			}
		}

		/// <summary>
		/// Adds a cool bar dock to the dictionary.
		/// </summary>
		/// <param name="name">User readable name for the CoolBarDock</param>
		/// <param name="coolBarDock">A CoolBarDock control</param>
		[Description("Add a cool bar dock")]
		public void Add(string name, CoolBarDock coolBarDock)
		{
			// Throws if the name is already present or is null, since DictionaryBase wraps a
			// Hashtable.
			Dictionary.Add(name, coolBarDock);
		}
	
		/// <summary>
		/// Used to remove a CoolBarDock from the dictionary.
		/// </summary>
		/// <param name="name">Name of the CoolBarDock to remove</param>
		[Description("Remove a cool bar dock")]
		public void Remove(string name)
		{
			// Removing a name that is not present does nothing and raises no error.
			Dictionary.Remove(name);
		}

		/// <summary>
		/// Used to check if a CoolBarDock exists within the dictionary.
		/// </summary>
		/// <param name="name">name of the CoolBarDock to check for</param>
		/// <returns>true if the CoolBarDock is found, false otherwise.</returns>
		[Description("Check for a cool bar dock")]
		public bool Contains(string name)
		{
			return Dictionary.Contains(name);
		}

		/// <summary>
		/// Find the first key that points to the specified CoolBarDock instance.  It's possible
		/// that multiple names point to the same CoolBarDock instance.
		/// </summary>
		/// <param name="coolBarDock">the CoolBarDock instance to search for</param>
		/// <returns>The first string key that points to the specified CoolBarDock instance,
		/// otherwise null</returns>
		[Description("Find first key for a cool bar dock")]
		public string FindFirst(CoolBarDock coolBarDock)
		{
			// Hashtable order is not insertion order, so "first" means first in enumeration, not
			// the earliest added.
			foreach (DictionaryEntry entry in Dictionary)
			{
				// Comparison is by reference, so an equal but distinct CoolBarDock does not match.
				if (entry.Value == coolBarDock)
				{
					return (entry.Key as string);
				}
			}
			return null;
		}
	}
}
