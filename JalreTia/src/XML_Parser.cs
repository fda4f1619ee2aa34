/*
 * Loads an XML string and records its element names, both in document order and once each in the
 * order first seen. It then answers counts and lookups by name and by a 1-based position.
 * load_string_xml must run first, because it stores the bytes that each get_elemet_by_name_index
 * call rereads with a new reader, and it fills the arrays the counting methods use. The readers'
 * XmlResolver is set to null, so no external resources are fetched.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;


namespace JalreTia
{
    public class XML_Parser
    {
        private List<string> elements = new List<string>();
        private List<string> elements_distincts = new List<string>();
        private String_Tools strtools = new String_Tools();
        private string[] elements_distinctsArray;
        private string[] elementsArray;
        public XmlTextReader xml_reader;
        private byte[] xml_string_byte;



        public string get_elemet_by_name_index(string name, int index)
        {
            int count = 1; //елементите с индекс нула не съществуват
            XmlTextReader xml_reader_temp;
            MemoryStream memoryStream;

            memoryStream = new MemoryStream(xml_string_byte);
            xml_reader_temp = new XmlTextReader(memoryStream);
            xml_reader_temp.XmlResolver = null;

            while (xml_reader_temp.Read())
            {
                if (xml_reader_temp.NodeType == XmlNodeType.Element)
                {
                    if (xml_reader_temp.Name == name)
                    {
                        // Only elements with the requested name advance count. With index 2 and
                        // name "item", the second <item> in document order is returned, and 0 or
                        // an index past the last match returns "".
                        if (count == index)
                        {
                            // ReadInnerXml returns the element's child markup as well as its text.
                            return xml_reader_temp.ReadInnerXml();
                        }
                        count++;
                    }
                }
            }

            return "";
        }
        public string get_elemet_distinct(int index)
        {
            // Index 1 is the first distinct name seen; anything out of range returns "".
            if (index >= 1 && index <= elements_distincts.Count)
                return elements_distinctsArray[index - 1];

            return "";
        }
        public int how_elemet_by_name(string name)
        {
            int count = 0;

            // Every occurrence is counted, so <r><i/><i/></r> gives 2 for "i".
            foreach (string element in elementsArray)
            {
                if (element == name)
                {
                    count++;
                }
            }

            return count;
        }
        public int how_elemets_distincts()
        {
            return elements_distinctsArray.Length;
        }
        public void load_string_xml(string xml_string)
        {
            elements.Clear();
            elements_distincts.Clear();
            xml_string_byte = strtools.stringToByte(xml_string);
            MemoryStream memoryStream = new MemoryStream(xml_string_byte);
            // The public xml_reader is left at the end of the document after loading.
            xml_reader = new XmlTextReader(memoryStream);
            xml_reader.XmlResolver = null;

            while (xml_reader.Read())
            {
                if (xml_reader.NodeType == XmlNodeType.Element)
                {
                    // Name is the qualified name, so "x:item" and "item" are counted as different
                    // names.
                    elements.Add(xml_reader.Name);
                    if (!elements_distincts.Contains(xml_reader.Name))
                    {
                        elements_distincts.Add(xml_reader.Name);
                    }
                }
            }
            // The arrays snapshot the last loaded document, and the lists are cleared when the
            // next load starts.
            elementsArray = elements.ToArray();
            elements_distinctsArray = elements_distincts.ToArray();
        }

        public void set_encode(string enc)
        {
            strtools.set_encode(enc);
        }
    }
}
