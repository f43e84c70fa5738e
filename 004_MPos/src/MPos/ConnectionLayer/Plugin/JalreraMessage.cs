/*
 * Holds a message as a map of named string fields plus a map of named lists of small string maps,
 * which callers fill with addStringFieldValueInSubField and register with addAcqStruct. Integers
 * and binary buffers are stored as text through Utility's numeric-string and ASCII-hex
 * conversions, and are turned back on read with a base given by the caller or with hex decoding.
 * Reads of absent or empty fields mostly yield "", 0 or a caller default instead of throwing; the
 * sub-structure readers and getLongFieldValue's parsing are the exceptions.
 */
using System;
using System.Collections.Generic;
using MPos.ConnectionLayer.Common;

namespace MPos.ConnectionLayer.Plugin
{
	public class JalreraMessage
	{
		protected Dictionary<string, string>						fieldsMap					= new Dictionary<string, string>();
		/// <summary>
		/// Keyed by the index string given to addAcqStruct; each value is the caller's own list
		/// object, not a copy.
		/// </summary>
		private   Dictionary<string,List< Dictionary<string, string>>>	jalreraMessageAcquirerStructList	= new Dictionary<string, List<Dictionary<string, string>>>() ;
		private Logger logger = new Logger("JalreraMessage");
		//------------------------------------------------------
		public JalreraMessage()
		{
		}
		//------------------------------------------------------
		public JalreraMessage(JalreraMessage jalreraMessage)
		{
			// Flat fields are copied entry by entry, so the new message gets its own map.
			foreach(String fn in jalreraMessage.fieldsMap.Keys)
			{
				this.addStringFieldValue(fn, jalreraMessage.getStringFieldValue(fn)); 
			}
			foreach(String fn in jalreraMessage.jalreraMessageAcquirerStructList.Keys)
			{
				List< Dictionary<string, string>> acqList		=  jalreraMessage.getStructFieldValue(fn);
				// The struct lists are not cloned: the same List instances are added, so a
				// sub-field change made through either message shows in both.
				jalreraMessageAcquirerStructList.Add(fn,acqList);
			}
		}
		//------------------------------------------------------
		public void addStringFieldValue(string fieldName, string fieldValue)
		{
			// Removing first makes a repeated name replace the old value, where Dictionary.Add
			// alone would throw on a duplicate key; removing an absent key does nothing.
			fieldsMap.Remove(fieldName);
			fieldsMap.Add(fieldName,fieldValue);
		}

		//------------------------------------------------------
		public void addIntegerFieldValue(string fieldName, int fieldValue, int baseValue)
		{
			fieldsMap.Remove(fieldName);
			addStringFieldValue(fieldName, Utility.buildNumericStringValueFromIntegerValue(fieldValue,baseValue));
		}
		//------------------------------------------------------
		public void addBinaryFieldValue(string fieldName, CLBuffer fieldValue)
		{
			fieldsMap.Remove(fieldName);
			addStringFieldValue(fieldName, Utility.byteArrayToAsciiHex(fieldValue.getDataBuffer()));
		}
		//------------------------------------------------------
		public string getStringFieldValue(string fieldName)
		{
			string fieldStringValue = null;
			try
			{
				// The indexer throws KeyNotFoundException for an absent name, which becomes an
				// empty string, so callers cannot tell an absent field from a stored empty one.
				fieldStringValue = fieldsMap[fieldName];
			}
			catch (Exception)
			{
				return "";
			}
			return fieldStringValue;
		}
		//------------------------------------------------------
		public int getIntegerFieldValue(string	fieldName, int baseValue, int defaultValue )
		{
			string fieldStringValue = null;
			try
			{
				fieldStringValue = fieldsMap[fieldName];
			}
			catch (Exception )
			{
				return defaultValue;
			}
			if (string.IsNullOrEmpty(fieldStringValue))
			{
				return defaultValue;
			}
			int returnVal;
			try
			{
				// Convert.ToInt32 accepts only bases 2, 8, 10 and 16; any other base or malformed
				// text throws and falls back to defaultValue. For example, "1A" with base 16 gives
				// 26, while "1G" gives defaultValue.
				returnVal = Convert.ToInt32(fieldStringValue,baseValue);
			}
            catch (Exception )
            {
                returnVal = defaultValue;
            }
			return returnVal;

		}
		//------------------------------------------------------
		public int getIntegerFieldValue(string fieldName, int baseValue)
		{
			logger.debug(">>>  getIntegerFieldValue()");
			string fieldStringValue = null;
			try
			{
				fieldStringValue = fieldsMap[fieldName];
			}
			catch (Exception )
            {
                logger.error("***ERROR*** Exception catched:  in  fieldStringValue = fieldsMap[" + fieldName + "]");
				return 0;
			}
			// An absent field is logged and gives 0, but an empty one gives 0 without logging.
			if (string.IsNullOrEmpty(fieldStringValue))
			{
				return 0;
			}
			
			try
			{
				return Convert.ToInt32(fieldStringValue,baseValue);
			}
            catch (Exception )
            {
                logger.error("***ERROR*** Exception catched:  in  Convert.ToInt32(fieldStringValue, baseValue)");
                return 0;
			}
		}
		//------------------------------------------------------
		public long getLongFieldValue(string fieldName, int baseValue)
		{
			string fieldStringValue = null;
			try
			{
				fieldStringValue = fieldsMap[fieldName];
			}
			catch (Exception )
			{
				return 0;
			}
			if (string.IsNullOrEmpty(fieldStringValue))
			{
				return 0;
			}
			// Unlike the integer getters, parse errors are not caught here, so malformed text or
			// an unsupported base throws from Convert.ToInt64.
			return Convert.ToInt64(fieldStringValue, baseValue);
		}
		//------------------------------------------------------
		public CLBuffer getBinaryFieldValue(string fieldName)
		{
			// An absent field reaches the hex decoder as an empty string through
			// getStringFieldValue.
			byte[] retBuf		= Utility.buildByteArrayFromAsciiHexValue(getStringFieldValue(fieldName));
			return new CLBuffer(retBuf);
		}
		//------------------------------------------------------
		public int numberOfFields()
		{
			return fieldsMap.Count;
		}
		//------------------------------------------------------
		public string fieldNameByIndex(int index )
		{
			int cnt					= 0;
            // Keys are walked in Dictionary enumeration order, which is not a documented order, so
            // an index only means something against the same unchanged map; an index outside
            // 0..Count-1 gives "".
            foreach (string key in fieldsMap.Keys)
            {
                if (cnt == index)
                {
                    return key;
                }
				cnt++;
			}
			return "";
		}
		//------------------------------------------------------
		public void addStringFieldValueInSubField(List< Dictionary<string, string>> arrAcquirer, string fieldName, string fieldValue)
		{
			// Each call appends a new one-entry map, so a repeated name is kept as a separate
			// entry rather than replacing the old one.
			Dictionary<string, string> valuesHash	= new Dictionary<string, string> ();
			valuesHash.Add(fieldName,fieldValue);
			arrAcquirer.Add(valuesHash);
		}
		//------------------------------------------------------
		public void addAcqStruct(List< Dictionary<string, string>> arrAcquirer, string index)
		{
			// Dictionary.Add throws ArgumentException if index is already registered, unlike
			// addStringFieldValue, which replaces.
			jalreraMessageAcquirerStructList.Add(index,arrAcquirer);
		}
		//------------------------------------------------------------------------
		public virtual string getNameFieldValueFromArray(string index ,string fieldName )
		{
			// An unregistered index throws KeyNotFoundException here, and it is not caught.
			List<Dictionary<string, string>>	jalreraMessageAcquirerStructList=   this.jalreraMessageAcquirerStructList[index];
			var enumerator														= jalreraMessageAcquirerStructList.GetEnumerator();
			string returnValue													= null;
			// Maps are scanned in list order, stopping at the first one that holds fieldName with
			// a non-null value; maps lacking it throw and are skipped. For example, with
			// [{A:"1"},{B:"2"}] and "B", the first map is skipped and "2" is returned.
			while (enumerator.MoveNext())
			{
				Dictionary<string, string> subStructMap			= enumerator.Current; 
				try
				{
					returnValue									= subStructMap[fieldName];
				}
				catch (Exception  )
				{
					continue;
				}
				if (returnValue != null)
				{
					break;
				}
				returnValue										= "";
			}
			// Null, meaning no match, and empty both collapse to "".
			if (returnValue == null)
			{
				return "";
			}
			if (returnValue.Length == 0)
			{
				return "";
			}
			return returnValue;
		}

		public int getIntegerFieldValueFromArray(string index, string fieldName, int baseInt)
		{
			// A missing sub-field reads as 0, as a missing field does in getIntegerFieldValue.
			string fieldStringValue = getNameFieldValueFromArray(index, fieldName);
			// Malformed text is not caught here, so Convert.ToInt32 throws; for example, "FF" with
			// base 16 gives 255.
			return fieldStringValue.Length == 0 ? 0 : Convert.ToInt32(fieldStringValue, baseInt);
		}

		/**
         * return the structure referenced by fieldName
         * @param fieldName
         * @return
         */
		//------------------------------------------------------------------------
		public List<Dictionary<string, string>> getStructFieldValue(string fieldName)
		{
			// The stored list itself is returned, so changes the caller makes to it alter this
			// message; an unknown name gives null.
			this.jalreraMessageAcquirerStructList.TryGetValue(fieldName, out var retVal);
			if (retVal == null) return null;
			return retVal;
		}
	}
}
