/*
 * Typed wrappers over CollectionBase: NewCollections stores feature classes and FeatureCursors
 * stores feature cursors, each method passing straight to the inner List. In NewCollections the
 * FName, IFClass and IFCursor properties are separate fields that neither read nor change the
 * stored list.
 */
using ESRI.ArcGIS.Geodatabase;
using System.Collections;

namespace OBVOZO.ArcGIS.GXMLConverter
{
	public class NewCollections:CollectionBase
	{
		private string fName;
		private IFeatureClass ifeatureclass;
		private IFeatureCursor ifeaturecursor;

		public string FName
		{
			get
			{
				return fName;
			}
			set
			{
				fName = value;
			}
		}
		public IFeatureClass IFClass
		{
			get
			{
				return ifeatureclass;
			}
			set
			{
				ifeatureclass = value;
			}
		}
		public IFeatureCursor IFCursor
		{
			get
			{
				return ifeaturecursor;
			}
			set
			{
				ifeaturecursor = value;
			}
		}
		public int Add(IFeatureClass feature)
		{
			return List.Add(feature);
		}

		/// <summary>
		/// CollectionBase throws ArgumentException when the item is not in the list.
		/// </summary>
		public void Remove(IFeatureClass feature)
		{
			List.Remove(feature);
		}

		public void Insert(int index, IFeatureClass feature)
		{
			List.Insert(index, feature);
		}

		public int IndexOf(IFeatureClass feature)
		{
			return List.IndexOf(feature);
		}

		public bool Contains(IFeatureClass feature)
		{
			return List.Contains(feature);
		}
	}
	public class FeatureCursors : CollectionBase
	{
		/// <summary>
		/// Casts the stored item on read; an index outside 0 to Count-1 throws
		/// ArgumentOutOfRangeException.
		/// </summary>
		public IFeatureCursor this[int index]
		{
			get
			{
				return ((IFeatureCursor)List[index]);
			}
			set
			{
				List[index] = value;
			}
		}
		/// <summary>
		/// Returns the index at which the cursor was appended.
		/// </summary>
		public int Add(IFeatureCursor cursor)
		{
			return List.Add(cursor);
		}

		public void Remove(IFeatureCursor cursor)
		{
			List.Remove(cursor);
		}

		public void Insert(int index, IFeatureCursor cursor)
		{
			List.Insert(index, cursor);
		}

		public int IndexOf(IFeatureCursor cursor)
		{
			return List.IndexOf(cursor);
		}

		public bool Contains(IFeatureCursor cursor)
		{
			return List.Contains(cursor);
		}
	}
}
