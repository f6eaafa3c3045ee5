using System.Collections;
using System.Configuration;
using System.Xml;

namespace CustomItemHandler
{
    /// <summary>
    /// Handler for a custom config section; the result is an ArrayList of Site objects.
    /// </summary>
    public class CustomTagHandler : IConfigurationSectionHandler
    {
        /// <summary>
        /// Read-only holder for one site entry; values are fixed at construction.
        /// </summary>
        public class Site
        {
            private string m_ID;
            private string m_Name;
            private string m_DSN;
            private string m_Status;

            public Site(string siteID, string siteName, string siteDSN, string siteStatus)
            {
                m_ID = siteID;
                m_Name = siteName;
                m_DSN = siteDSN;
                m_Status = siteStatus;
            }

            public string ID
            {
                get
                {
                    return m_ID;
                }
            }

            public string Name
            {
                get
                {
                    return m_Name;
                }
            }

            public string DSN
            {
                get
                {
                    return m_DSN;
                }
            }

            public string Status
            {
                get
                {
                    return m_Status;
                }
            }
        }

        /// <summary>
        /// Called by the configuration system with the section's XML; parent and configContext are
        /// not used, so nothing is merged from a parent config.
        /// </summary>
        public object Create(object parent, object configContext, XmlNode section)
        {
            string strDSN, siteID, siteName, siteStatus;
            //Declared a new ArrayList object that is used to hold results
            ArrayList arr = new ArrayList();
            //XmlNodeList is a selection of XML nodes. We can loop through these
            XmlNodeList nodes = section.SelectNodes("site");
            //Loop through the <site> nodes and assign values to variables
            foreach (XmlNode node in nodes)
            {
                // Each site element must carry id, name, dsn and status attributes; a missing one
                // makes GetNamedItem return null and the Value read throws, failing the whole
                // section.
                siteID = node.Attributes.GetNamedItem("id").Value;
                siteName = node.Attributes.GetNamedItem("name").Value;
                strDSN = node.Attributes.GetNamedItem("dsn").Value;
                siteStatus = node.Attributes.GetNamedItem("status").Value;

                //Insert the site details into the ArrayList object
                arr.Add(new Site(siteID, siteName, strDSN, siteStatus));
            }
            //Return the updated ArrayList object
            return arr;
        }
    }
}
