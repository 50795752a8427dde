using System;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines a typed value predicate provider using "out VALUE" and a function returning
	/// "true" if attribute was found, or "false" if not found.
	/// </summary>
	/// <remarks>This delegation is useful to granularly find the last definition of an
	/// annotating attribute in a hierachy by traversing a linked-list of inheritance.
	/// </remarks>
	internal delegate bool AttribPredicate<TAttribute, TValue>(TAttribute attrib,
		out TValue value) where TAttribute : Attribute;
}
