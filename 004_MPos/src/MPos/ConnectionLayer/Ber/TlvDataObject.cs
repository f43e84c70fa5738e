/*
 * Holds one TLV node: a tag plus either raw value bytes or an array of child nodes. isCompound
 * tells the two apart by whether the children array is non-null. Constructors turn a string into
 * UTF-8 bytes and an int into a BCD buffer of the given size, and getNumericValue reverses the BCD
 * step with the same size. Equals and GetHashCode compare children, tag and value by content, so
 * two separately built objects with the same bytes are equal.
 */
using MPos.ConnectionLayer.Common;
using System;
using System.Collections;
using System.Linq;
using System.Text;

namespace MPos.ConnectionLayer.Ber
{
    public class TlvDataObject
    {

        private byte[] tag;

        private byte[] value;

        private TlvDataObject[] childrenTlvDataObject;

        public TlvDataObject(byte[] tag, byte[] value)
        {
            this.tag = tag;
            this.value = value;
        }

        public TlvDataObject(byte[] tag, String value)
            : this(tag, Utility.stringToByteArray(value))
        {

        }

        /// <summary>
        /// Leaves value null; the encoder uses the children instead.
        /// </summary>
        public TlvDataObject(byte[] tag, TlvDataObject[] childrenTlvDataObject)
        {
            this.tag = tag;
            this.childrenTlvDataObject = childrenTlvDataObject;
        }

        /// <summary>
        /// size is the length passed to BcdBuffer, and reading the value back with getNumericValue
        /// needs the same size.
        /// </summary>
        public TlvDataObject(byte[] tag, int value, int size)
        {
            this.tag = tag;
            this.value = new BcdBuffer(size, value).getBcdBuffer();
        }

        public byte[] getTag()
        {
            return tag;
        }

        public byte[] getValue()
        {
            return value;
        }

        /// <summary>
        /// Decodes the value bytes as UTF-8; the compound form has no value bytes to decode.
        /// </summary>
        public object getAnsValue()
        {
            return System.Text.Encoding.UTF8.GetString(value,0,value.Length);
        }

        public int getNumericValue(int size)
        {
            return new BcdBuffer(size, value).getIntValue();
        }

        public Boolean isCompound()
        {
            return childrenTlvDataObject != null;
        }

        public TlvDataObject[] getChildrenTlvDataObject()
        {
            return childrenTlvDataObject;
        }

        /// <summary>
        /// Hashes the array contents, as Equals compares them.
        /// </summary>
        public override int GetHashCode()
        {
            int prime = 31;
            int result = 1;
            // Children are hashed through the structural comparer, so nested objects contribute
            // through their own GetHashCode override.
            result = prime * result + (childrenTlvDataObject == null ? 0 : StructuralComparisons.StructuralEqualityComparer.GetHashCode(childrenTlvDataObject));
            result = prime * result + (tag == null ? 0 : StructuralComparisons.StructuralEqualityComparer.GetHashCode(tag));
            result = prime * result + (value == null ? 0 : StructuralComparisons.StructuralEqualityComparer.GetHashCode(value));
            return result;
        }

        public override bool Equals(object obj)
        {
            // Children are checked first, then tag, then value. Children use SequenceEqual, which
            // calls each child's Equals and so recurses through nested levels.
            if (this == obj)
            {
                return true;
            }
            if (obj == null)
            {
                return false;
            }
            if (this.GetType() != obj.GetType())
            {
                return false;
            }

            TlvDataObject other = (TlvDataObject)obj;

            if (childrenTlvDataObject == null)
            {
                if (other.childrenTlvDataObject != null)
                {
                    return false;
                }
            }
            else if (other.childrenTlvDataObject == null || !childrenTlvDataObject.SequenceEqual(other.childrenTlvDataObject))
            {
                return false;
            }

            if (tag == null)
            {
                if (other.tag != null)
                {
                    return false;
                }
            }
            else if (!tag.SequenceEqual(other.tag))
            {
                return false;
            }

            if (value == null)
            {
                if (other.value != null)
                {
                    return false;
                }
            }
            else if (!value.SequenceEqual(other.value))
            {
                return false;
            }
            return true;
        }

        public override string ToString()
        {
            // A compound object prints its value as "null", and the children array prints as its
            // type name rather than its elements.
            return "TlvDataObject [tag=" + Common.Utility.byteArrayToHexString(tag) + ", value=" + Common.Utility.byteArrayToHexString(value) + ", childrenTlvDataObject=" + Convert.ToString(childrenTlvDataObject) + "]";
        }
    }
}
