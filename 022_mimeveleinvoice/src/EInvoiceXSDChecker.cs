/*
 * Detects which CII (ZUGFeRD/Factur-X) profile or UBL document type an invoice XML stream carries,
 * then validates it against XSD files embedded as assembly resources. Detection loads the stream
 * into an XDocument, reads the guideline ID or the root namespace, and maps it to an enum. The
 * Check methods chain detection, a lookup of resource names in static dictionaries, and
 * ValidateXML, printing the outcome to the console. Each stream-reading step seeks to the start
 * first, and detection rewinds again afterwards, so the stream must be seekable and can be read
 * several times in a row.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using mimevel.einvoice.cii;

namespace mimevel.einvoice
{
    /// <summary>
    /// Stateless apart from the two static resource dictionaries; every member is static.
    /// </summary>
    public class EInvoiceXSDChecker
    {

        /// <summary>
        /// Validates the XML.
        /// </summary>
        /// <param name="xmlStream">The XML stream.</param>
        /// <param name="type">The ZUGFeRD or UBL type.</param>
        internal static bool ValidateXML(Stream xmlStream, object type)
        {
            var xmlSchemaSet = new XmlSchemaSet();
            var addedSchemas = new HashSet<string>(); // To track added schemas by resource name
            string[]? xsdResourceNames =  null;
            // The type argument is matched by runtime type. A boxed ZugferdType or UBLType selects
            // its resource list; anything else leaves the list null and returns false.
            if (type is ZugferdType zugferdType)
            { 
                xsdResourceNames = GetXsdResources(zugferdType);
            }
            if (type is UBLType ublType)
            {
                xsdResourceNames = GetXsdResources(ublType);
            }
            if (xsdResourceNames == null)
            {
                return false;
            }

            foreach (var xsdResourceName in xsdResourceNames)
            {
                // Resource names containing the UBL schema prefix are skipped, so only CII profile
                // schemas ever enter the schema set.
                if (!xsdResourceName.Contains("mimevel.einvoice.xsd.ubl"))
                {
                    if (!addedSchemas.Contains(xsdResourceName))  // Check if this schema has already been added
                    {
                        // GetManifestResourceStream returns null for an unknown name, which is
                        // reported below as FileNotFoundException.
                        using (Stream xsdStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(xsdResourceName)!)
                        {
                            if (xsdStream == null)
                            {
                                throw new FileNotFoundException($"Resource '{xsdResourceName}' not found");
                            }

                            // DTD processing is enabled only for reading the schema files
                            // themselves, not the invoice.
                            var settings = new XmlReaderSettings
                            {
                                DtdProcessing = DtdProcessing.Parse, // Allow DTDs
                            };
                            using (var schemaReader = XmlReader.Create(xsdStream, settings))
                            {
                                try
                                {

                                    var schema = XmlSchema.Read(schemaReader, null);
                                    // A schema is added only if no schema with the same target
                                    // namespace is already in the set; a schema skipped this way
                                    // is not recorded in addedSchemas.
                                    if (!xmlSchemaSet.Schemas().Cast<XmlSchema>().Any(existingSchema => existingSchema.TargetNamespace == schema.TargetNamespace))
                                    {
                                        xmlSchemaSet.Add(schema);
                                        addedSchemas.Add(xsdResourceName);  // Mark this schema as added
                                    }
                                }
                                catch (XmlSchemaException ex)
                                {
                                    Console.WriteLine($"Schema error: {ex.Message}");
                                    throw;
                                }
                            }
                        }
                    }
                }
            }
            var isValid = true;
            var readerSettings = new XmlReaderSettings
            {
                Schemas = xmlSchemaSet,
                ValidationType = ValidationType.Schema
            };
            // Warnings are only printed. An error sets isValid to false but reading continues, so
            // every error in the document is printed before the result is returned.
            readerSettings.ValidationEventHandler += (sender, e) =>
            {
                if (e.Severity == XmlSeverityType.Warning)
                {
                    Console.WriteLine("Warning: " + e.Message);
                }
                else if (e.Severity == XmlSeverityType.Error)
                {
                    Console.WriteLine("Error: " + e.Message);
                    isValid = false;
                }
            };

            // Rewinds so validation starts at the first byte wherever the caller left the stream;
            // this requires a seekable stream.
            xmlStream.Seek(0, SeekOrigin.Begin);
            // Reading through to the end is what drives validation; the handler above collects the
            // outcome.
            using (var reader = XmlReader.Create(xmlStream, readerSettings))
            {
                while (reader.Read()) ;
            }

            return isValid;
        } // ValidateXML


        /// <summary>
        /// Returns UNKNOWN when the guideline ID element is missing, since the empty fallback
        /// matches no profile. It also returns UNKNOWN when loading or parsing throws.
        /// </summary>
        public static ZugferdType DetermineZugferdType(Stream xmlStream)
        {
            try
            {
                _ = xmlStream.Seek(0, SeekOrigin.Begin);
                // The whole stream is parsed before the ID is looked up, so malformed XML ends up
                // in the catch.
                var doc = XDocument.Load(xmlStream);

                // Defining namespaces
                XNamespace ramNamespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100";

                // extract the guideline ID
                string idValue = doc.Descendants(ramNamespace + "GuidelineSpecifiedDocumentContextParameter")
                                   .Elements(ramNamespace + "ID")
                                   .FirstOrDefault()?.Value ?? string.Empty;

                Console.WriteLine("Debug: Extracted ID value: " + idValue);

                return DetermineZugferdType(idValue);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error: " + ex.Message);
                return ZugferdType.UNKNOWN;
            }
            finally
            {
                // Rewinding in finally runs on success and failure alike, so the next reader
                // starts at the beginning.
                _ = xmlStream.Seek(0, SeekOrigin.Begin);
            }
        } // DetermineZugferdType


        /// <summary>
        /// Only roots named Invoice or CreditNote are considered, and their namespace URI then
        /// picks the type, so an Invoice root in a foreign namespace still yields UNKNOWN. Any load
        /// error is caught and also yields UNKNOWN.
        /// </summary>
        public static UBLType DetermineUBLType(Stream xmlStream)
        {
            try
            {
                _ = xmlStream.Seek(0, SeekOrigin.Begin);
                var doc = XDocument.Load(xmlStream);

                if (doc.Root.Name.LocalName == "Invoice" || doc.Root.Name.LocalName == "CreditNote")
                {
                    string rootNamespace = doc.Root.Name.Namespace.NamespaceName;
                    Console.WriteLine("Debug: extracted root namespace: " + rootNamespace);
                    return DetermineUBLType(rootNamespace);
                }

                return UBLType.UNKNOWN;
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error: " + ex.Message);
                return UBLType.UNKNOWN;
            }
            finally
            {
                _ = xmlStream.Seek(0, SeekOrigin.Begin);
            }
        } // DetermineUBLType



        public static ZugferdType DetermineZugferdType(string id)
        {
            // Exact matches cover the listed guideline IDs, and each listed XRechnung variant maps
            // to EN16931.
            var result = id switch
            {
                "urn:factur-x.eu:1p0:minimum" => ZugferdType.MINIMUM,
                "urn:factur-x.eu:1p0:basicwl" => ZugferdType.BASIC_WL,
                "urn:cen.eu:en16931:2017" => ZugferdType.EN16931,
                "urn:cen.eu:en16931:2017#compliant#urn:factur-x.eu:1p0:basic" => ZugferdType.BASIC,
                "urn:cen.eu:en16931:2017#conformant#urn:factur-x.eu:1p0:extended" => ZugferdType.EXTENDED,
                "urn:cen.eu:en16931:2017#compliant#urn:xoev-de:kosit:standard:xrechnung_2.0" => ZugferdType.EN16931,
                "urn:cen.eu:en16931:2017#compliant#urn:xoev-de:kosit:standard:xrechnung_2.1" => ZugferdType.EN16931,
                "urn:cen.eu:en16931:2017#compliant#urn:xoev-de:kosit:standard:xrechnung_2.2" => ZugferdType.EN16931,
                "urn:cen.eu:en16931:2017#compliant#urn:xoev-de:kosit:standard:xrechnung_2.2#conformant#urn:xoev-de:kosit:extension:xrechnung_2.2" => ZugferdType.EN16931,
                _ => ZugferdType.UNKNOWN,
            };

            if (result == ZugferdType.UNKNOWN)
            {
                // Fallback for IDs not in the list:
                // "urn:cen.eu:en16931:2017#compliant#urn:xoev-de:kosit:standard:xrechnung_3.0"
                // splits on '#' into three parts. One part equals the EN 16931 URN and one starts
                // with the XRechnung prefix, so the result becomes EN16931.
                List<string> result2 = id.Split('#').ToList();

                if (result2.Contains("urn:cen.eu:en16931:2017"))
                {
                    if (result2.Find(item => item.StartsWith("urn:xoev-de:kosit:standard:xrechnung_")) != null)
                    {
                        result = ZugferdType.EN16931;
                    }
                }
            }

            return result;
        } // DetermineZugferdType


        /// <summary>
        /// Compares the full namespace URI exactly; any other value yields UNKNOWN.
        /// </summary>
        public static UBLType DetermineUBLType(string id) => id switch
        {
            "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2" => UBLType.Invoice,
            "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2" => UBLType.CreditNote,
            _ => UBLType.UNKNOWN,
        }; // DetermineUBLType


        /// <summary>
        /// Built once when the class is first used and read through GetXsdResources, where a
        /// missing key returns an empty array.
        /// </summary>
        private static readonly Dictionary<ZugferdType, string[]> crossIndustryXsdResources = InitializeCrossIndustryXsdResources();

        private static readonly Dictionary<UBLType, string[]> unifiedBusinessLanguageXsdResources = InitializeUnifiedBusinessLanguageXsdResources();



        /// <summary>
        /// Each profile lists four resource names: the main profile schema, then its qualified,
        /// reusable aggregate and unqualified data type modules.
        /// </summary>
        private static Dictionary<ZugferdType, string[]> InitializeCrossIndustryXsdResources() => new()
        {
            { ZugferdType.BASIC, new[] { "mimevel.einvoice.xsd.cii.BASIC.FACTUR-X_BASIC.xsd", "mimevel.einvoice.xsd.cii.BASIC.FACTUR-X_BASIC_urn_un_unece_uncefact_data_standard_QualifiedDataType_100.xsd", "mimevel.einvoice.xsd.cii.BASIC.FACTUR-X_BASIC_urn_un_unece_uncefact_data_standard_ReusableAggregateBusinessInformationEntity_100.xsd", "mimevel.einvoice.xsd.cii.BASIC.FACTUR-X_BASIC_urn_un_unece_uncefact_data_standard_UnqualifiedDataType_100.xsd" } },
            { ZugferdType.BASIC_WL, new[] { "mimevel.einvoice.xsd.cii.BASIC_WL.FACTUR-X_BASIC-WL.xsd", "mimevel.einvoice.xsd.cii.BASIC_WL.FACTUR-X_BASIC-WL_urn_un_unece_uncefact_data_standard_QualifiedDataType_100.xsd", "mimevel.einvoice.xsd.cii.BASIC_WL.FACTUR-X_BASIC-WL_urn_un_unece_uncefact_data_standard_ReusableAggregateBusinessInformationEntity_100.xsd", "mimevel.einvoice.xsd.cii.BASIC_WL.FACTUR-X_BASIC-WL_urn_un_unece_uncefact_data_standard_UnqualifiedDataType_100.xsd" } },
            { ZugferdType.EN16931, new[] { "mimevel.einvoice.xsd.cii.EN16931.FACTUR-X_EN16931.xsd", "mimevel.einvoice.xsd.cii.EN16931.FACTUR-X_EN16931_urn_un_unece_uncefact_data_standard_QualifiedDataType_100.xsd", "mimevel.einvoice.xsd.cii.EN16931.FACTUR-X_EN16931_urn_un_unece_uncefact_data_standard_ReusableAggregateBusinessInformationEntity_100.xsd", "mimevel.einvoice.xsd.cii.EN16931.FACTUR-X_EN16931_urn_un_unece_uncefact_data_standard_UnqualifiedDataType_100.xsd" } },
            { ZugferdType.EXTENDED, new[] { "mimevel.einvoice.xsd.cii.EXTENDED.FACTUR-X_EXTENDED.xsd", "mimevel.einvoice.xsd.cii.EXTENDED.FACTUR-X_EXTENDED_urn_un_unece_uncefact_data_standard_QualifiedDataType_100.xsd", "mimevel.einvoice.xsd.cii.EXTENDED.FACTUR-X_EXTENDED_urn_un_unece_uncefact_data_standard_ReusableAggregateBusinessInformationEntity_100.xsd", "mimevel.einvoice.xsd.cii.EXTENDED.FACTUR-X_EXTENDED_urn_un_unece_uncefact_data_standard_UnqualifiedDataType_100.xsd" } },
            { ZugferdType.MINIMUM, new[] { "mimevel.einvoice.xsd.cii.MINIMUM.FACTUR-X_MINIMUM.xsd", "mimevel.einvoice.xsd.cii.MINIMUM.FACTUR-X_MINIMUM_urn_un_unece_uncefact_data_standard_QualifiedDataType_100.xsd", "mimevel.einvoice.xsd.cii.MINIMUM.FACTUR-X_MINIMUM_urn_un_unece_uncefact_data_standard_ReusableAggregateBusinessInformationEntity_100.xsd", "mimevel.einvoice.xsd.cii.MINIMUM.FACTUR-X_MINIMUM_urn_un_unece_uncefact_data_standard_UnqualifiedDataType_100.xsd" } },
        };

        /// <summary>
        /// UNKNOWN has no entry and yields an empty array, which the Check method reports as having
        /// no XSD resources.
        /// </summary>
        public static string[] GetXsdResources(ZugferdType zugferdType) => crossIndustryXsdResources.TryGetValue(zugferdType, out var resources) ? resources : Array.Empty<string>();


        /// <summary>
        /// Prints its result rather than returning it; an UNKNOWN profile stops before any
        /// validation.
        /// </summary>
        public static void CheckZugferdTypeAndValidateXML(Stream xmlStream)
        {
            var zugferdType = DetermineZugferdType(xmlStream);
            if (zugferdType == ZugferdType.UNKNOWN)
            {
                Console.WriteLine("Cannot determine the ZUGFeRD type from the provided XML file.");
                return;
            }

            if (GetXsdResources(zugferdType).Length > 0)
            {
                _ = xmlStream.Seek(0, SeekOrigin.Begin);
                // The enum is boxed to object to match ValidateXML's parameter, which dispatches
                // on runtime type.
                var isValid = ValidateXML(xmlStream, (object)zugferdType);
                Console.WriteLine($"XML is {(isValid ? string.Empty : "not ")}valid for ZUGFeRD type {zugferdType}.");
            }
            else
            {
                Console.WriteLine($"No XSD resources available for ZUGFeRD type {zugferdType}.");
            }
        } // CheckZugferdTypeAndValidateXML

        /// <summary>
        /// Same flow as the CII check, but the UBL resource list is first filtered to the resources
        /// present in the assembly.
        /// </summary>
        public static void CheckUBLTypeAndValidateXML(Stream xmlStream)
        {
            var ublType = DetermineUBLType(xmlStream);
            if (ublType == UBLType.UNKNOWN)
            {
                Console.WriteLine("Cannot determine the ZUGFeRD type from the provided XML file.");
                return;
            }

            if (GetXsdResources(ublType).Length > 0)
            {
                _ = xmlStream.Seek(0, SeekOrigin.Begin);
                // ValidateXML skips every UBL-prefixed resource name, so the schema set it builds
                // for a UBL type is empty.
                var isValid = ValidateXML(xmlStream, ublType);
                Console.WriteLine($"XML is {(isValid ? string.Empty : "not ")}valid for ubl type {ublType}.");
            }
            else
            {
                Console.WriteLine($"No XSD resources available for ubl type {ublType}.");
            }
        } // CheckUBLTypeAndValidateXML



        /// <summary>
        /// Invoice and CreditNote share five common component schemas and differ only in the last
        /// one, the main-document schema.
        /// </summary>
        private static Dictionary<UBLType, string[]> InitializeUnifiedBusinessLanguageXsdResources() => new()
        {
            { UBLType.Invoice, new[] { "mimevel.einvoice.xsd.ubl.common.UBL-CommonAggregateComponents-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.CCTS_CCT_SchemaModule-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.UBL-UnqualifiedDataTypes-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.UBL-CommonBasicComponents-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.UBL-CommonExtensionComponents-2.1.xsd", "mimevel.einvoice.xsd.ubl.maindoc.UBL-Invoice-2.1.xsd" } },
            { UBLType.CreditNote, new[] { "mimevel.einvoice.xsd.ubl.common.UBL-CommonAggregateComponents-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.CCTS_CCT_SchemaModule-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.UBL-UnqualifiedDataTypes-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.UBL-CommonBasicComponents-2.1.xsd", "mimevel.einvoice.xsd.ubl.common.UBL-CommonExtensionComponents-2.1.xsd", "mimevel.einvoice.xsd.ubl.maindoc.UBL-CreditNote-2.1.xsd" } },
        };

        /// <summary>
        /// Only the UBL schemas embedded in this assembly are named, so a check without them reports
        /// that no XSD resources are available.
        /// </summary>
        public static string[] GetXsdResources(UBLType ublType) => unifiedBusinessLanguageXsdResources.TryGetValue(ublType, out var resources) ? resources.Where(name => Assembly.GetExecutingAssembly().GetManifestResourceInfo(name) != null).ToArray() : Array.Empty<string>();




        // Enum for Unified Business Language types of the EInvoice
        public enum UBLType
        {
            Invoice,
            CreditNote,
            /// <summary>
            /// Returned when detection fails or no namespace mapping matches.
            /// </summary>
            UNKNOWN,
        } // UBLType




        // Enum for ZUGFeRD types
        public enum ZugferdType
        {
            BASIC,
            BASIC_WL,
            EN16931,
            EXTENDED,
            MINIMUM,
            /// <summary>
            /// Returned when detection fails or the guideline ID matches no mapping.
            /// </summary>
            UNKNOWN,
        } // ZugferdType

    } // EInvoiceXSDChecker

}
