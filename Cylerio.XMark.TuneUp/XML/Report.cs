/*
 * Serializable structs form a nested report tree: a System holds Categories, each Category holds
 * Tweaks, and each Tweak holds name-value Properties.
 */
using System;

namespace Cylerio.XMark.TuneUp.XML {
	[Serializable()]
	public struct Property {
		public string Name;
		public string Value;
	}

	[Serializable()]
	public struct Tweak {
		public string Name;
		public string ID;
		public Property[] Properties;
	}

	[Serializable()]
	public struct Category {
		public string Name;
		public Tweak[] Tweaks;
	}

	[Serializable()]
	public struct System {
		public string Name;
		/// <summary>
		/// Held as plain text rather than a DateTime.
		/// </summary>
		public string Date;
		public Category[] Categories;
	}
}
