/*
 * Helpers for LINQ to XML that read or write the value or an attribute of the first element in a
 * sequence, build attributes, and move namespace declarations off elements.
 * CreateNamespaceAttribute tags each declaration with its XNamespace. RemoveNamespaceAttributes
 * acts only on declarations carrying that tag: it deletes those already declared in scope or
 * already collected, and moves the rest into a caller's list. The closure class holds those scope
 * arguments for calls made item by item.
 */
namespace FidUpdate.My;

#pragma warning disable CS1573
#pragma warning disable CS8981

[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
[global::System.Diagnostics.DebuggerNonUserCode]
internal sealed partial class InternalXmlHelper
{
	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
	private InternalXmlHelper()
	{
	}

	[global::System.Runtime.CompilerServices.SpecialName]
	public static string? get_Value(global::System.Collections.Generic.IEnumerable<global::System.Xml.Linq.XElement> source)
	{
		// Only the first element counts: its Value is returned, or null when the sequence is
		// empty.
		foreach (global::System.Xml.Linq.XElement item in source)
		{
			return item.Value;
		}
		return null;
	}

	[global::System.Runtime.CompilerServices.SpecialName]
	public static void set_Value(global::System.Collections.Generic.IEnumerable<global::System.Xml.Linq.XElement> source, string? value)
	{
		// Writes to the first element only and does nothing on an empty sequence.
		foreach (global::System.Xml.Linq.XElement item in source)
		{
			item.Value = value;
			break;
		}
	}

	[global::System.Runtime.CompilerServices.SpecialName]
	public static string? get_AttributeValue(global::System.Collections.Generic.IEnumerable<global::System.Xml.Linq.XElement> source, global::System.Xml.Linq.XName name)
	{
		foreach (global::System.Xml.Linq.XElement item in source)
		{
			// The cast gives null when the first element lacks the attribute; an empty sequence
			// also gives null.
			return (string?)item.Attribute(name);
		}
		return null;
	}

	[global::System.Runtime.CompilerServices.SpecialName]
	public static void set_AttributeValue(global::System.Collections.Generic.IEnumerable<global::System.Xml.Linq.XElement> source, global::System.Xml.Linq.XName name, string? value)
	{
		foreach (global::System.Xml.Linq.XElement item in source)
		{
			// Only the first element is changed; a null value removes the attribute there.
			item.SetAttributeValue(name, value);
			break;
		}
	}

	[global::System.Runtime.CompilerServices.SpecialName]
	public static string? get_AttributeValue(global::System.Xml.Linq.XElement source, global::System.Xml.Linq.XName name)
	{
		return (string?)source.Attribute(name);
	}

	[global::System.Runtime.CompilerServices.SpecialName]
	public static void set_AttributeValue(global::System.Xml.Linq.XElement source, global::System.Xml.Linq.XName name, string? value)
	{
		source.SetAttributeValue(name, value);
	}

	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
	public static global::System.Xml.Linq.XAttribute? CreateAttribute(global::System.Xml.Linq.XName name, object? value)
	{
		// A null value yields no attribute at all rather than an empty one.
		if (value == null)
		{
			return null;
		}
		return new global::System.Xml.Linq.XAttribute(name, global::System.Runtime.CompilerServices.RuntimeHelpers.GetObjectValue(value));
	}

	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
	public static global::System.Xml.Linq.XAttribute? CreateNamespaceAttribute(global::System.Xml.Linq.XName name, global::System.Xml.Linq.XNamespace ns)
	{
		global::System.Xml.Linq.XAttribute attribute = new global::System.Xml.Linq.XAttribute(name, ns.NamespaceName);
		// The annotation is what RemoveNamespaceAttributes looks for; declarations without it are
		// left alone there.
		attribute.AddAnnotation(ns);
		return attribute;
	}

	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
	public static object? RemoveNamespaceAttributes(string[]? inScopePrefixes, global::System.Xml.Linq.XNamespace[]? inScopeNs, global::System.Collections.Generic.List<global::System.Xml.Linq.XAttribute>? attributes, object obj)
	{
		// Null, and objects that are neither an element nor a sequence, come back unchanged.
		if (obj != null)
		{
			if (obj is global::System.Xml.Linq.XElement elem)
			{
				return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, elem);
			}
			if (obj is global::System.Collections.IEnumerable elems)
			{
				return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, elems);
			}
		}
		return obj;
	}

	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
	public static global::System.Xml.Linq.XElement? RemoveNamespaceAttributes(string[]? inScopePrefixes, global::System.Xml.Linq.XNamespace[]? inScopeNs, global::System.Collections.Generic.List<global::System.Xml.Linq.XAttribute>? attributes, global::System.Xml.Linq.XElement? e)
	{
		if (e != null)
		{
			global::System.Xml.Linq.XAttribute? attribute = e.FirstAttribute;
			while (attribute != null)
			{
				// Taken before any Remove, because a detached attribute no longer leads on to its
				// siblings.
				global::System.Xml.Linq.XAttribute? nextAttribute = attribute.NextAttribute;
				if (attribute.IsNamespaceDeclaration)
				{
					global::System.Xml.Linq.XNamespace ns = attribute.Annotation<global::System.Xml.Linq.XNamespace>();
					string localName = attribute.Name.LocalName;
					// Declarations without the namespace annotation stay on the element untouched.
					if ((object)ns != null)
					{
						if (inScopePrefixes != null && inScopeNs != null)
						{
							for (int i = 0; i < inScopePrefixes.Length; i++)
							{
								string prefix = inScopePrefixes[i];
								global::System.Xml.Linq.XNamespace inScopeNamespace = inScopeNs[i];
								// A prefix already in scope is removed if it binds the same
								// namespace and kept otherwise, and either way it is handled no
								// further. Example: xmlns:a bound to N1, with in-scope a=N1, is
								// removed; with a=N2 it stays.
								if (localName.Equals(prefix))
								{
									if (ns == inScopeNamespace)
									{
										attribute.Remove();
									}
									attribute = null;
									break;
								}
							}
						}
						if (attribute != null)
						{
							if (attributes != null)
							{
								for (int j = 0; j < attributes.Count; j++)
								{
									global::System.Xml.Linq.XAttribute existing = attributes[j];
									string existingName = existing.Name.LocalName;
									global::System.Xml.Linq.XNamespace existingNs = existing.Annotation<global::System.Xml.Linq.XNamespace>();
									// Same test against declarations already collected, matching
									// local names among annotated ones only.
									if ((object)existingNs != null && localName.Equals(existingName))
									{
										if (ns == existingNs)
										{
											attribute.Remove();
										}
										attribute = null;
										break;
									}
								}
							}
							if (attribute != null)
							{
								// A prefix seen nowhere else is moved off the element into the
								// caller's list, so later elements find it there.
								attribute.Remove();
								attributes.Add(attribute);
							}
						}
					}
				}
				attribute = nextAttribute;
			}
		}
		// The same element is returned, changed in place.
		return e;
	}

	/// <summary>
	/// Captures the three scope arguments so many items can be processed with the same scope;
	/// ProcessObject returns non-elements as they are.
	/// </summary>
	[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
	[global::System.Diagnostics.DebuggerNonUserCode]
	private sealed class RemoveNamespaceAttributesClosure
	{
		private readonly string[]? m_inScopePrefixes;

		private readonly global::System.Xml.Linq.XNamespace[]? m_inScopeNs;

		private readonly global::System.Collections.Generic.List<global::System.Xml.Linq.XAttribute>? m_attributes;

		[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
		internal RemoveNamespaceAttributesClosure(string[]? inScopePrefixes, global::System.Xml.Linq.XNamespace[]? inScopeNs, global::System.Collections.Generic.List<global::System.Xml.Linq.XAttribute>? attributes)
		{
			m_inScopePrefixes = inScopePrefixes;
			m_inScopeNs = inScopeNs;
			m_attributes = attributes;
		}

		[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
		internal global::System.Xml.Linq.XElement? ProcessXElement(global::System.Xml.Linq.XElement elem)
		{
			return InternalXmlHelper.RemoveNamespaceAttributes(m_inScopePrefixes, m_inScopeNs, m_attributes, elem);
		}

		[global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Never)]
		internal object? ProcessObject(object obj)
		{
			if (obj is global::System.Xml.Linq.XElement elem)
			{
				return InternalXmlHelper.RemoveNamespaceAttributes(m_inScopePrefixes, m_inScopeNs, m_attributes, elem);
			}
			return obj;
		}
	}
}
