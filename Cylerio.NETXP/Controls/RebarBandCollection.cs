using System;
using System.Collections;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// Represents a collection of <see cref="RebarBand"/> objects.
	/// </summary>
	public sealed class RebarBandCollection : CollectionBase
	{
		/// <summary>
		/// Notifies that the parent object has changed some properties or a band.
		/// </summary>
		public event EventHandler Changed;

		/// <summary>
		/// Sets a predefined band ID counter.
		/// </summary>
		private int m_idCounter = 0;

		/// <summary>
		/// Creates a new <see cref="RebarBandCollection"/> instance.
		/// </summary>
		public RebarBandCollection()
		{
		}

		/// <summary>
		/// Gets or sets a <see cref="RebarBand"/> object based on the specified index.
		/// </summary>
		public RebarBand this[int index]
		{
			get
			{
				// This rejects both negative indexes and indexes at or past Count.
				if (index < 0 || index >= this.Count)
                    throw new ArgumentOutOfRangeException("index", index.ToString(), "Index out of range.");

				return (RebarBand) List[index];
			}
			set
			{
				// No range check is made here; the underlying list throws for a bad index.
				List[index] = value;
			}
		}

		/// <summary>
		/// Copies the contents of this collection to an array.
		/// </summary>
		public void CopyTo(System.Array array, int index)
		{
			List.CopyTo(array, index);
		}
		
		/// <summary>
		/// Called internally when the collection changes.
		/// </summary>
		protected override void OnClear()
		{
			base.OnClear();
			foreach (RebarBand band in this) band.Changed -= new EventHandler(item_Changed);
		}

		/// <summary>
		/// Called internally when the collection changes.
		/// </summary>
		protected override void OnClearComplete()
		{
			base.OnClearComplete();
			// Clear() does not pass through Add or Remove, so this override is the only place a
			// clear notifies the owner.
			RaiseChanged();
		}

		/// <summary>
		/// Called internally when the collection changes.
		/// </summary>
		protected override void OnInsertComplete(int index, object value)
		{
			base.OnInsertComplete(index, value);
			((RebarBand) value).Changed += new EventHandler(item_Changed);
			RaiseChanged();
		}

		/// <summary>
		/// Called internally when the collection changes.
		/// </summary>
		protected override void OnRemoveComplete(int index, object value)
		{
			base.OnRemoveComplete(index, value);
			((RebarBand) value).Changed -= new EventHandler(item_Changed);
			RaiseChanged();
		}

		/// <summary>
		/// Called internally when the collection changes.
		/// </summary>
		protected override void OnSetComplete(int index, object oldValue, object newValue)
		{
			base.OnSetComplete(index, oldValue, newValue);
			((RebarBand) oldValue).Changed -= new EventHandler(item_Changed);
			((RebarBand) newValue).Changed += new EventHandler(item_Changed);
			RaiseChanged();
		}

		/// <summary>
		/// Called internally when we insert a new item into the list.
		/// </summary>
		protected override void OnInsert(int index, object value)
		{
			base.OnInsert (index, value);
		}

		/// <summary>
		/// Adds a new <see cref="RebarBand"/> instance to the collection and
		/// returns the index.
		/// </summary>
		public int Add(RebarBand item)
		{
			return List.Add(item);
		}

		/// <summary>
		/// Adds (in sequence) a series of items to this collection.
		/// </summary>
		public void AddRange(RebarBand[] items)
		{
			// A null array throws before any band is added, and an empty array still raises
			// Changed.
			foreach (RebarBand item in items) Add(item);
			RaiseChanged();
		}

		/// <summary>
		/// Inserts a <see cref="RebarBand"/> in the specified index. Any bands, at
		/// and after the specified index will be shifted down by one.
		/// </summary>
		public void Insert(int index, RebarBand item)
		{
			List.Insert(index, item);
		}

		/// <summary>
		/// Removes the <see cref="RebarBand"/> at the given index.
		/// </summary>
		public void RemoveAt(int index)
		{
			// The band is looked up first so an out-of-range index throws before anything is
			// removed. Removal then goes by index, so the entry at index is the one taken out even
			// when the same band appears earlier in the list.
			RebarBand band = (RebarBand) List[index];

			List.RemoveAt(index);
		}

		/// <summary>
		/// Removes the given <see cref="RebarBand"/> from this collection.
		/// </summary>
		public void Remove(RebarBand item)
		{
			// A band not in the list is ignored quietly, since List.Remove would otherwise throw
			// ArgumentException for it.
			if (!List.Contains(item)) return;

			List.Remove(item);
		}

		/// <summary>
		/// Returns whether or not the given <see cref="RebarBand"/> exists 
		/// in this collection.
		/// </summary>
		public bool Contains(RebarBand item)
		{
			return List.Contains(item);
		}

		/// <summary>
		/// Returns the (zero-based) index of the given <see cref="RebarBand"/>
		/// instance.
		/// </summary>
		public int IndexOf(RebarBand item)
		{
			return List.IndexOf(item);
		}

		/// <summary>
		/// Returns a <see cref="RebarBand"/> object based on its ID.
		/// </summary>
		public RebarBand BandFromID(int id)
		{
			// This is a linear scan that returns the first band with a matching ID, so duplicate
			// IDs hide the later bands.
			foreach (RebarBand band in this)
				if (band.ID == id) return band;
			// Returns null when no band has the ID, including on an empty collection.
			return null;
		}

		/// <summary>
		/// Returns a predefined ID counter (internal use only).
		/// </summary>
		internal int NextID() { return m_idCounter++; }

		/// <summary>
		/// Fires the <see cref="Changed"/> event.
		/// </summary>
		public void RaiseChanged()
		{
			// Handlers receive null instead of EventArgs.Empty, so they must not read the event
			// argument.
			if (Changed != null) Changed(this, null);
		}

		private void item_Changed(object sender, EventArgs e)
		{
			RaiseChanged();
		}
	}
}
