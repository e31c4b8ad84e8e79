/*
 * Accumulates processing messages, each with a path and an optional exception, and turns them into
 * one XML document. The document has a log root that holds one item element per entry, in the
 * order the entries were added.
 */
using System;
using System.Collections;
using System.Xml;
using Microsoft.ApplicationBlocks.ExceptionManagement;

namespace ExchangeBackup
{
	public class ProcessLog
	{
		private ArrayList _logList;
		public ProcessLog()
		{
			_logList = new ArrayList();
		}

		public void AddEntry(string message, string path, Exception ex)
		{
			ProcessEntry entry = new ProcessEntry();
			entry.message = message;
			entry.path = path;
			entry.ex = ex;
			_logList.Add(entry);
		}

		public XmlDocument SerializeToXml()
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml("<log></log>");

			XmlNode node;
			XmlAttribute attribute;
			XmlDocument exDoc;
			XmlNode exNode;

			// Each entry becomes an item element with the path in an attribute also named item and
			// the text in a message attribute. An exception adds an Exception child that holds the
			// inner XML of the exception management block's serialized document, so that
			// document's own root element is left out.
			foreach(ProcessEntry entry in _logList)
			{				
				node = doc.CreateElement("item");

				attribute = doc.CreateAttribute("item");
				attribute.Value = entry.path;
				node.Attributes.Append(attribute);

				attribute = doc.CreateAttribute("message");
				attribute.Value = entry.message;
				node.Attributes.Append(attribute);

				if(entry.ex != null)
				{
					exDoc = ExceptionManager.SerializeToXml(entry.ex, null);
					exNode = doc.CreateElement("Exception");
					exNode.InnerXml = exDoc.DocumentElement.InnerXml;
					node.AppendChild(exNode);
				}

				doc.DocumentElement.AppendChild(node);
			}
			return doc;
		}

		public int Count
		{
			get { return _logList.Count; }
		}

		private struct ProcessEntry 
		{
			public string message;
			public string path;
			public Exception ex;
		}
	}
}
