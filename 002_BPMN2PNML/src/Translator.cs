/*
 * Chains three XSLT filters, shared by every instance, so one Translate call turns a BPMN reader
 * into a PNML reader.
 */
using System.Xml;
using PNMLUtilities;

namespace BPMN2PNML {
	/// <summary>
	/// Takes BPMN xml and translates it into PNML xml.
	/// </summary>
	public class Translator : IXMLFilter {
		private static PNMLUtilities.XsltXmlFilter bpml2pnmlFilter;
		private static PNMLUtilities.XsltXmlFilter pnmlSubnetReductionFilter;
		private static PNMLUtilities.XsltXmlFilter pnmlBiflowRemovalFilter;

		/// <summary>
		/// Loads the three stylesheets once for the type, so all instances reuse the same filter
		/// objects.
		/// </summary>
		static Translator() {
			bpml2pnmlFilter = new XsltXmlFilter(@"BPMN2PNML\PNMLElements.xsl");
			pnmlSubnetReductionFilter = new XsltXmlFilter(@"BPMN2PNML\ReplaceSimpleSubnets.xsl");
			pnmlBiflowRemovalFilter = new XsltXmlFilter(@"BPMN2PNML\FromBiflowToSingleFlow.xsl");
		}

		/// <summary>
		/// Takes a BPMN XmlReader and turns it into a PNML XmlReader.
		/// </summary>
		public XmlReader Translate(XmlReader bpmnReader) {
			// The calls nest inside out: element mapping runs first, biflow removal works on its
			// PNML, and subnet reduction runs last.
			return pnmlSubnetReductionFilter.Translate(pnmlBiflowRemovalFilter.Translate(bpml2pnmlFilter.Translate(bpmnReader)));
		}
	}
}
