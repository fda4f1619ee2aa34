/*
 * Builds an XML element tree in memory and writes it out as a string. Each node holds a tag and
 * either child nodes or text, and toXML calls itself on each child.
 */
using System;
using System.Collections.Generic;
using System.Web;

namespace JalreTia
{
	public class XML_Creator
	{
		/// <summary>
		/// Appends the node to the list of children, the same as set_XML_children; null is refused
		/// with false.
		/// </summary>
		public bool add_children(XML_Creator children)
		{
			if (children == null)
				return false;

			XML_children.Add(children);
			return true;
		}


		public string get_STR_children()
		{
			return STR_children;
		}

		public string get_tag()
		{
			return tag;
		}

		public List<XML_Creator> get_XML_children()
		{
			return XML_children;
		}


		private string STR_children = "";
		private String_Tools strtools = new String_Tools();
		private string tag = "";
		private List<XML_Creator> XML_children = new List<XML_Creator>();



		public void set_encode(string enc)
		{
			strtools.set_encode(enc);
		}
		

		public bool set_STR_children(string children)
		{
			// Text is stored only after EncodeHTMLString has run on it, so toXML writes it
			// unchanged.
			children = strtools.EncodeHTMLString(children);
			STR_children = children;
			return true;
		}

		public bool set_tag(string tag)
		{
			// A blank tag keeps the previous tag and returns false. The tag itself is never
			// escaped.
			tag = tag.Trim();
			if (tag == "")
				return false;

			this.tag = tag;
			return true;
		}

		public bool set_XML_children(XML_Creator children)
		{
			if (children == null)
				return false;

			XML_children.Add(children);
			return true;
		}
		

		public string toXML()
		{
			string result = "";
			result += "<" + tag + ">";
			// The text is ignored whenever there are children. For example, a node "a" with a
			// child "b" holding "x" gives <a><b>x</b></a>.
			if (XML_children.Count > 0)
			{
				foreach (XML_Creator children in XML_children)
				{
					result += children.toXML();
				}
			}
			else
			{
				result += STR_children;
			}
			return result + "</" + tag + ">";
		}

	}
}
