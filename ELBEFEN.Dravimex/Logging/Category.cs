using System;
using System.Configuration;
using System.IO;
using System.Text;

namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// Represents a category tree that can be used to categorize LogEntry instances.
    /// </summary>
    public class Category
    {
        /// <summary>
        /// Separates category levels in the log file. A name that contains this character is read
        /// back as extra levels, because TryRead splits on it.
        /// </summary>
        internal const Char OutputDelim = '\x2';
        private static Category _defaultCategory;

        /// <summary>
        /// This runs once per application domain, so the configured default category is read only
        /// once and later appSettings changes are not seen by Default. A configured value is split
        /// on '|' into a tree; for example, "A|B" gives B under A.
        /// </summary>
        static Category()
        {
            if ( String.IsNullOrEmpty( ConfigurationManager.AppSettings["Application.Logging.DefaultCategory"] ) )
                _defaultCategory = new Category( "(Default)" );
            else
                _defaultCategory = Create( ConfigurationManager.AppSettings["Application.Logging.DefaultCategory"] );
        }

        /// <summary>
        /// Reads a Category from a log file and returns false if an error occurred during reading.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="category"></param>
        /// <returns></returns>
        internal static Boolean TryRead( String value, out Category category )
        {
            // Cool behavior of String.Split: string may not contain the delimiter, but that is ok
            //  because it still returns an array with one string value (the original passed string).
            // This will be useful when/if data items are added to the log formatting, because data names
            //  can then not contain the delimiter.
            try
            {
                // Split never returns an empty array, even when no delimiter is present, so
                // parts[0] always exists. A null value throws here, and the catch below turns that
                // into a false return.
                String[] parts = value.Split( new Char[] { OutputDelim } );
                // Only a blank first (root) level is rejected. Blank inner or leaf levels are
                // accepted as they are.
                if ( parts.Length == 0 || String.IsNullOrEmpty( parts[0].Trim() ) )
                {
                    category = null;
                    return false;
                }

                // The last part becomes the returned leaf and the first part becomes its root,
                // which reverses WriteTo. For example, parts A, B, C yield C, whose parent is B,
                // whose parent is A.
                category = new Category( parts, parts.Length - 1 );
                return true;
            }
            catch
            {
                // ReSharper disable once EmptyGeneralCatchClause
            }
        
            category = null;
            return false;
        }

        private Category _parentCategory;
        private string _name;

#region Constructors
        /// <summary>
        /// Instantiates a new category without a parent or child category.
        /// </summary>
        public Category( string name )
        {
            _name = name;
        }
        /// <summary>
        /// Instantiates a new category with a parent, and no child category.
        /// </summary>
        public Category( Category parentCategory, string name )
            : this( name )
        {
            _parentCategory = parentCategory;
        }

        // only Category.Create and Category.TryRead call this constructor because
        // they pass a reverse ordered index (by passing names.Length - 1, which simulates the tree).
        private Category( String[] parts, int index )
            : this( parts[index] )
        {
            // Each call builds one level and recurses toward index 0, so the chain is as deep as
            // the array is long. The starting index must lie within the array; an empty array
            // makes parts[index] throw.
            if ( ( index - 1 ) >= 0 )
                _parentCategory = new Category( parts, index - 1 );
        }

#endregion

        /// <summary>
        /// Writes the root first, with OutputDelim between levels and none after the leaf. This is
        /// the layout TryRead expects.
        /// </summary>
        internal void WriteTo( StreamWriter writer )
        {
            if ( _parentCategory != null )
            {
                _parentCategory.WriteTo( writer );
                writer.Write( OutputDelim );
            }

            writer.Write( _name );
        }

        /// <summary>
        /// Instantiates a Category with the same name and ParentCategory as this Category. All child branches are gone when cloned.
        /// </summary>
        /// <returns></returns>
        public Category Clone()
        {
            // Builds a fresh chain up to the root, so the copy shares no Category instance with
            // the original.
            if ( _parentCategory == null )
                return new Category( Name );
            return new Category( _parentCategory.Clone(), Name );
        }
        /// <summary>
        /// Creates a category OR sub-category tree using the passed values as both the name and hierarchy. For example,
        /// this Create method will create a category tree as follows:
        /// 
        /// A
        ///   B
        ///     C
        ///       D (with the given "Detail" name value)
        /// 
        /// The last category in the tree is returned (i.e., D in the example above).
        /// 
        /// And using the vertical bar delimited name create method:
        /// 
        /// Category|Subcategory|SubSubCategory will turn into:
        /// 
        /// Category
        ///   Subcategory
        ///     SubSubCategory
        /// 
        /// NOTE: The given names must not contain the new line or tab characters, or unexpected behavior will occur.
        /// </summary>
        /// <param name="names"></param>
        /// <returns></returns>
        public static Category Create( params String[] names )
        {
            // names must hold at least one element. The last element becomes the returned leaf.
            return new Category( names, names.Length - 1 );
        }
        /// <summary>
        /// Creates a new top tree category with the given vertical-bar-delimted names.
        /// </summary>
        /// <param name="categoryPath">For example "Fenriria|Imaging|Modality A", the required name segments for the
        /// tree. The delimiting character is a vertical bar.</param>
        /// <returns></returns>
        public static Category Create( String categoryPath )
        {
            // Split keeps empty segments, so "A||B" yields a middle level with an empty name.
            return Create( categoryPath.Split( '|' ) );
        }

        /// <summary>
        /// Returns a new category which has the given subCategoryName as its name, and whose parent category is this category.
        /// </summary>
        /// <param name="subCategoryName"></param>
        /// <returns></returns>
        public Category CreateSubCategory( String subCategoryName )
        {
            return new Category( this, subCategoryName );
        }

        /// <summary>
        /// Returns the default category for this application domain. It is defined when the Dravimex.Logging.Category class
        /// is first used with a call to the static constructor for Category.
        /// </summary>
        public static Category Default
        {
            get { return _defaultCategory; }
        }
        /// <summary>
        /// Gets the name of this category.
        /// </summary>
        public string Name
        {
            get { return _name; }
        }
        /// <summary>
        /// Returns the names of all categories along the parent category path, joined with " > ".
        /// </summary>
        public string FullPathName
        {
            get
            {
                // The root comes first; for example, chain A, B, C gives "A > B > C".
                StringBuilder sb = new StringBuilder();
                foreach( Category category in GetCategoryPath() )
                {
                    if ( sb.Length > 0 )
                        sb.Append( " > " );
                    sb.Append( category.Name );
                }

                return sb.ToString();
            }
        }

        /// <summary>
        /// Gets the parent category of this category.
        /// </summary>
        public Category ParentCategory
        {
            get { return _parentCategory; }
        }
        /// <summary>
        /// Returns the root category of this object's category tree.
        /// </summary>
        public Category Root
        {
            get
            {
                if ( _parentCategory == null )
                    return this;
                return _parentCategory.Root;
            }
        }

        /// <summary>
        /// Gets an ordered array of this category and every category along the parent category path.
        /// </summary>
        /// <returns></returns>
        internal Category[] GetCategoryPath()
        {
            // The first pass counts the levels so the array can be sized exactly.
            int length = 0;
            Category path = this;
            while ( path != null )
            {
                length++;
                path = path.ParentCategory;
            }

            Category[] categories = new Category[length];
            // The array is filled from the end while walking up the chain, so index 0 holds the
            // root and the last index holds this category. For example, C under B under A gives
            // [A, B, C].
            int index = length - 1;
            path = this;
            while ( path != null )
            {
                categories[index] = path;
                index--;
                path = path.ParentCategory;
            }

            return categories;
        }

        /// <summary>
        /// Returns a string that represents Category and all of its parent categories.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // Doubled braces produce literal braces, giving for example "{ A | B | C }".
            return String.Format( "{{ {0} }}", ToStringInternal() );
        }
        private string ToStringInternal()
        {
            if ( _parentCategory != null )
                return String.Format( "{0} | {1}", _parentCategory.ToStringInternal(), _name );
            return _name;
        }
    }
}
