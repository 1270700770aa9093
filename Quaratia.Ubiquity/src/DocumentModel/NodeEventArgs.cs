/*
 * Event data carrying one Node, set at construction and exposed read-only.
 */
using System;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class NodeEventArgs : EventArgs
	{
		public NodeEventArgs(Node newNode)
		{
			_node = newNode;
		}

		public Node Node
		{
			get
			{
				return _node;
			}
		}


		private Node _node;
	}
}
