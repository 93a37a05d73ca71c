/*
 * Static helpers that read and write child elements and attributes on System.Xml nodes; the
 * settings reader uses them to build its tree as sections are first needed.
 */
using System.Windows.Forms;
using System.Xml;

namespace Visual.Micro.Xml {
    /// <summary>
    ///     xml helper class
    /// </summary>
    public class XmlHelper {
        #region properties

        /// <summary>
        /// Name is evaluated as an XPath relative to x, so a plain name returns the first matching
        /// child element. A new element is appended only when none exists, so repeated calls never
        /// add duplicates.
        /// </summary>
        public static XmlNode CreateOrGetElement(XmlNode x,  string Name) {
            var r = x.SelectSingleNode(Name);
            if ( r == null ) {
                r = x.OwnerDocument.CreateElement(Name);
                x.AppendChild(r);
            }

            return r;
        }

        /// <summary>
        /// Always appends a new element, even when one with the same name already exists.
        /// </summary>
        public static XmlNode CreateElement(XmlNode x, string Name) {
            var r = x.OwnerDocument.CreateElement(Name);
            x.AppendChild(r);

            return r;
        }


        /// <summary>
        /// Returns the InnerText of the first matching child, or an empty string when there is
        /// none.
        /// </summary>
        public static string GetItemStringValue(XmlNode xNode, string PropName) {
            var r = xNode.SelectSingleNode(PropName);
            if ( r == null ) {
                return "";
            }

            return r.InnerText;
        }

        public static string GetAttribute(XmlNode xNode, string attributeName) {
            var oDefault = "";
            return GetAttribute(xNode, attributeName, oDefault);
        }

        /// <summary>
        /// Returns oDefault when the attribute is absent or when reading its text throws.
        /// </summary>
        public static string GetAttribute(XmlNode xNode, string attributeName, string oDefault) {
            var xAttribute = xNode.Attributes.GetNamedItem(attributeName);
            if ( xAttribute == null ) {
                return oDefault;
            }

            try {
                return xAttribute.InnerText;
            }
            catch {
                return oDefault;
            }
        }

        /// <summary>
        /// The name passes through XmlConvert.EncodeName, and appending replaces any attribute of
        /// the same name, so a value is overwritten rather than duplicated.
        /// </summary>
        public static XmlAttribute SetAttribute(XmlNode xAddTo, string attributeName, string sValue) {
            XmlAttribute xAttribute = xAddTo.OwnerDocument.CreateAttribute(System.Xml.XmlConvert.EncodeName(attributeName));
            xAddTo.Attributes.Append(xAttribute);
            xAttribute.InnerText = sValue;

            return xAttribute;
        }

        #endregion
    }
}
