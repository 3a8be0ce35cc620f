/*
 * Holds localized display text for one language and converts it to and from a DisplayInfo XML
 * element. The XElement constructor reads direct child elements by local name into the string
 * properties. WriteXmlFormattedObject writes the same element names back, so its output can be
 * read by that constructor. IsEmpty checks only the text fields and ignores Language.
 */
using TorriLor;
using evlaDex.Shared.Models;
using System;
using System.Xml;
using System.Xml.Linq;

namespace TordeNia
{
    public class DisplayInfo : Model<DisplayInfo>
    {
        public string CustomLocalizedDescription { get; set; } = string.Empty;
        public string CustomLocalizedIcon { get; set; } = string.Empty;
        public string CustomLocalizedName { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public string Documentation { get; set; } = string.Empty;
        public string IconURL { get; set; } = string.Empty;
        public string Keywords { get; set; } = string.Empty;
        public string Language { get; set; } = "en";
        public string Privacy { get; set; } = string.Empty;

        public DisplayInfo()
        {
            // Default constructor
        }

        public DisplayInfo(string language)
        {
            Language = language;
        }

        public DisplayInfo(XElement xmlFragment)
        {
            try
            {
                // The explicit string cast yields null when the attribute is missing, so Language
                // then becomes null instead of keeping "en".
                Language = (string)xmlFragment.Attribute("language");

                // Only direct children are visited and non-element nodes such as text or comments
                // are skipped. Names not listed below are ignored, and a repeated element
                // overwrites the earlier value.
                foreach (XNode node in xmlFragment.Nodes())
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        XElement element = (XElement)node;

                        // Matching uses LocalName, so a namespace on the element does not change
                        // which property it fills.
                        switch (element.Name.LocalName)
                        {
                            case "CustomDescription":
                                // Value concatenates all descendant text, so nested markup inside
                                // an element is flattened into one string.
                                CustomLocalizedDescription = element.Value;
                                break;
                            case "CustomIcon":
                                CustomLocalizedIcon = element.Value;
                                break;
                            case "CustomName":
                                CustomLocalizedName = element.Value;
                                break;
                            case "Description":
                                Description = element.Value;
                                break;
                            case "Documentation":
                                Documentation = element.Value;
                                break;
                            case "Icon":
                                IconURL = element.Value;
                                break;
                            case "Keywords":
                                Keywords = element.Value;
                                break;
                            case "Privacy":
                                Privacy = element.Value;
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a null fragment, is logged and swallowed. Properties set
                // before the failure keep their values, and the rest stay at their defaults.
                ModelsLog.Exception?.Invoke("while initializing a Display Info from XML fragment.", ex);
            }
        }

        public bool IsEmpty
        {
            get
            {
                // Language is not checked, so an instance that has only a language still counts as
                // empty.
                return string.IsNullOrEmpty(CustomLocalizedDescription)
                       && string.IsNullOrEmpty(CustomLocalizedIcon)
                       && string.IsNullOrEmpty(CustomLocalizedName)
                       && string.IsNullOrEmpty(Description)
                       && string.IsNullOrEmpty(Documentation)
                       && string.IsNullOrEmpty(IconURL)
                       && string.IsNullOrEmpty(Keywords)
                       && string.IsNullOrEmpty(Privacy);
            }
        }

        public void WriteXmlFormattedObject(XmlWriter writer)
        {
            writer.WriteStartElement("DisplayInfo");
            writer.WriteAttributeString("language", this.Language);

            // The three custom elements are written only when set, while the five below are always
            // written, even as empty elements. Reading an empty element back gives an empty
            // string.
            if (!string.IsNullOrEmpty(this.CustomLocalizedDescription)) { writer.WriteElementString("CustomDescription", this.CustomLocalizedDescription); }
            if (!string.IsNullOrEmpty(this.CustomLocalizedIcon)) { writer.WriteElementString("CustomIcon", this.CustomLocalizedIcon); }
            if (!string.IsNullOrEmpty(this.CustomLocalizedName)) { writer.WriteElementString("CustomName", this.CustomLocalizedName); }

            writer.WriteElementString("Description", this.Description);
            writer.WriteElementString("Documentation", this.Documentation);
            writer.WriteElementString("Icon", this.IconURL);
            writer.WriteElementString("Keywords", this.Keywords);
            writer.WriteElementString("Privacy", this.Privacy);

            writer.WriteEndElement();
        }
    }
}
