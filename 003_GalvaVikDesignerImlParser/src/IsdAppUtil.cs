/*
 * Expands a for-each element by cloning its child elements and text once per iteration and
 * renaming the NAME attribute of each clone. SplitForEach returns a flat list of nodes, optionally
 * grouped per iteration into GROUP elements, with names taken from a lookup table or given a
 * numeric suffix. SplitForEachV2 returns one GROUP element of TYPE ForEach that holds a sub-group
 * for each prefix and suffix pair. Both methods create nodes through the for-each element's owner
 * document without inserting them, so the caller places the result in the DOM.
 */
using System.Collections;
using System.Xml;
using System.Globalization;

namespace GalvaVik.Designer.ImlParser
{
	public class IsdAppUtil
	{
        public static ArrayList SplitForEach(XmlElement forEachNode, Hashtable newNamesMap, ArrayList groupNamesList)
        {
            // An empty map means there are no iterations, and that is signalled by null rather
            // than by an empty list.
            if (newNamesMap.Count == 0)
            {
                return null;
            }

            // This table is shared across all iterations of one call, so fallback suffixes keep
            // rising: a child named btn that is missing from the map becomes btn1 in the first
            // iteration and btn2 in the second.
            Hashtable namesEncounteredSoFar = new Hashtable();

            // The iteration count is the length of whichever list the Hashtable enumerates first;
            // each index i below is then read from every list found in the map.
            int maxNumSplits = 0;
            foreach (ArrayList idList in newNamesMap.Values)
            {
                maxNumSplits = idList.Count;
                break;
			}


            ArrayList retList = new ArrayList();
            for (int i = 0; i < maxNumSplits; i++)
            {
                // for each split create new nodes
                XmlElement currentNewNode = null;
                // A GROUP wrapper is made only for iterations that have an entry in
                // groupNamesList; later iterations add their clones directly to the result list.
                if (groupNamesList != null && groupNamesList.Count > i)
                {
                    currentNewNode = forEachNode.OwnerDocument.CreateElement(forEachNode.Prefix, "GROUP", forEachNode.NamespaceURI);
                    XmlAttribute nameAttr = forEachNode.OwnerDocument.CreateAttribute(forEachNode.Prefix, "NAME", forEachNode.NamespaceURI);
                    nameAttr.Value = (string)groupNamesList[i];
                    currentNewNode.Attributes.Append(nameAttr);
                    retList.Add(currentNewNode);
                }
                    
                foreach(XmlNode parentNodeChild in forEachNode.ChildNodes)
                {
                    if (parentNodeChild is XmlElement)
                    {
                        XmlElement newOrClone = (XmlElement) parentNodeChild.CloneNode(true);
                        // The lookup uses IsdXmlSerializer.NameSpaceUri, so a NAME attribute in
                        // another namespace, or in none, is not renamed.
                        XmlAttribute nameAttr = newOrClone.Attributes["NAME", IsdXmlSerializer.NameSpaceUri];
                        if (nameAttr != null)
                        {
                            // Keys are the original NAME values: with the map {btn: [a, b]}, the
                            // btn clone is named a in iteration 0 and b in iteration 1.
                            ArrayList newNames = (ArrayList) newNamesMap[nameAttr.Value];
                            string newNameAddition = null;

                            if (newNames != null)
                            {
                                newNameAddition = (string) newNames[i];
                                nameAttr.Value = newNameAddition;
                            }
                            else
                            {
                                int suffix = 1;
                                while (true)
                                {
                                    // Uniqueness is checked on the upper-cased name, while the
                                    // stored value keeps the original case, so Btn and btn share
                                    // one counter: after Btn1, the next btn becomes btn2.
                                    string newAttrVal = nameAttr.Value.ToUpper(CultureInfo.InvariantCulture) + suffix.ToString();
                                    if (!namesEncounteredSoFar.Contains(newAttrVal))
                                    {
                                        nameAttr.Value = nameAttr.Value + suffix;
                                        namesEncounteredSoFar.Add(newAttrVal, "1");
                                        break;
                                    }
                                    suffix ++;
                                }
                            }
                        }

                        if (currentNewNode != null)
                        {
                            currentNewNode.AppendChild(newOrClone);
                        }
                        else
                        {
                            retList.Add(newOrClone);
                        }
                    }
                    else if (parentNodeChild is XmlText)
                    {
                        XmlText newOrClone = (XmlText) parentNodeChild.CloneNode(true);
                        if (currentNewNode != null)
                        {
                            currentNewNode.AppendChild(newOrClone);
                        }
                        else
                        {
                            retList.Add(newOrClone);
                        }
                    }
                }
            }
            return retList;
        }


     /// <summary>
     /// Returns null for an empty pair list, or as soon as a pair does not hold exactly two
     /// strings; in that case the group built so far is discarded.
     /// </summary>
     public static XmlElement SplitForEachV2(XmlElement forEachNode, ArrayList prefixSuffixArrayList)
     {
            if (prefixSuffixArrayList.Count == 0)
            {
                return null;
            }

            string prefix = "";
            string suffix = "";
            XmlElement currentGroupNode = forEachNode.OwnerDocument.
            CreateElement(forEachNode.Prefix, "GROUP", forEachNode.NamespaceURI);

            XmlAttribute nameAttr = forEachNode.OwnerDocument.
                CreateAttribute(forEachNode.Prefix, "NAME", forEachNode.NamespaceURI);
            // The for-each element must carry a NAME attribute in IsdXmlSerializer.NameSpaceUri,
            // and the new group takes that attribute's value.
            nameAttr.Value = forEachNode.Attributes["NAME", IsdXmlSerializer.NameSpaceUri].Value;
            currentGroupNode.Attributes.Append(nameAttr);

            XmlAttribute typeAttr = forEachNode.OwnerDocument.
                CreateAttribute(forEachNode.Prefix, "TYPE", forEachNode.NamespaceURI);
            typeAttr.Value = "ForEach";
            currentGroupNode.Attributes.Append(typeAttr);

            IEnumerator prefixSuffixArrayListIter = prefixSuffixArrayList.GetEnumerator();
            while (prefixSuffixArrayListIter.MoveNext()) 
            {
                string[] nextPrefixSuffix = (string[]) prefixSuffixArrayListIter.Current;

                if (nextPrefixSuffix.Length != 2)
                {
                    return null;
                }

                prefix = nextPrefixSuffix[0];
                suffix = nextPrefixSuffix[1];

                XmlElement subGroupNode = forEachNode.OwnerDocument.
                    CreateElement(forEachNode.Prefix, "GROUP", forEachNode.NamespaceURI);

                XmlAttribute subNameAttr = forEachNode.OwnerDocument.
                    CreateAttribute(forEachNode.Prefix, "NAME", forEachNode.NamespaceURI);
                subNameAttr.Value = prefix;
                subGroupNode.Attributes.Append(subNameAttr);

                // A newline text node goes before each sub-group and one more after the last, so
                // the serialized group shows each sub-group on its own line.
                XmlText t = forEachNode.OwnerDocument.CreateTextNode("\n");
                currentGroupNode.AppendChild(t);

                foreach (XmlNode parentNodeChild in forEachNode.ChildNodes)
                {
                    if (parentNodeChild is XmlElement) 
					{
                        XmlElement newOrClone = (XmlElement) parentNodeChild.CloneNode(true);
                        XmlAttribute subNameAttribute = newOrClone.Attributes["NAME", IsdXmlSerializer.NameSpaceUri];
                        if (subNameAttribute != null) {
                            // With the pair (top, _x), a child named btn becomes topbtn_x, inside
                            // a sub-group whose NAME is top.
                            subNameAttribute.Value = prefix + subNameAttribute.Value + suffix;
                        }

                        subGroupNode.AppendChild(newOrClone);
                    } else if (parentNodeChild is XmlText) {
                        XmlText textNode = (XmlText) parentNodeChild.CloneNode(true);
                        subGroupNode.AppendChild(textNode);
                    }
                }
                currentGroupNode.AppendChild(subGroupNode);
            }

            //     1. Create a subgroup for each Prefix and suffix pair.
            //     2. Duplicate every element in the foreach block in this subgroup.
            //         Each element's NAME has been prefixed and suffixed.
            //     3. Return the new main group node which will be inserted into the DOM.

            XmlText endText = forEachNode.OwnerDocument.CreateTextNode("\n");
            currentGroupNode.AppendChild(endText);

            return currentGroupNode;
     }
	}
}
