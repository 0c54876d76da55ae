/*
 * Declares the contract for nodes in XML canonicalization: each node writes its canonical text to
 * a builder, or feeds it into a hash, given its position relative to the root element.
 */
using System.Text;

namespace System.Security.Cryptography.Xml
{
    internal enum DocPosition
    {
        BeforeRootElement,
        InRootElement,
        AfterRootElement
    }

    internal interface ICanonicalizableNode
    {
        /// <summary>
        /// Settable, so a node can be marked in or out of the selected node set.
        /// </summary>
        bool IsInNodeSet { get; set; }
        void Write(StringBuilder strBuilder, DocPosition docPos, AncestralNamespaceContextManager anc);
        void WriteHash(HashAlgorithm hash, DocPosition docPos, AncestralNamespaceContextManager anc);
    }
}
