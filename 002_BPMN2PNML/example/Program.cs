/*
 * Translates the BPMN file named on the command line into PNML and prints it, indented.
 */
using System;
using System.Xml;

namespace BPMN2PNMLExample {
	static class Program {
		static void Main(string[] args) {
			using (XmlReader bpmn = XmlReader.Create(args[0]))
			using (XmlReader pnml = new BPMN2PNML.Translator().Translate(bpmn))
			using (XmlWriter output = XmlWriter.Create(Console.Out, new XmlWriterSettings { Indent = true })) {
				output.WriteNode(pnml, true);
			}
			Console.WriteLine();
		}
	}
}
