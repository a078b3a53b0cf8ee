using System;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Data;
using System.Windows.Forms;
using System.Text.RegularExpressions;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
	public static class MURemoteSerialization
    {
        /// <summary>
        /// Sender and receiver must agree on this flag, because compressed and plain payloads
        /// cannot be told apart on read.
        /// </summary>
        public static bool bUsingCompression = true;

        /// <summary>
        /// converts the convert object &quot;ObjectData&quot; of type &quot;ObjType&quot;
        /// to a string containing the information in XML format
        /// </summary>
        /// <param name="ObjType">The type of the object to convert (does not necesarily need to 
        /// match the type of the object being passed in</param>
        /// <param name="ObjectData">The object whose contents we want to serialize</param>
        /// <returns>binary</returns>
        public static byte[] SerializeBytes(Type ObjType, Object ObjectData)
        {
            // Returns the XML bytes, deflated when compression is on; returns null only on
            // FileNotFoundException, and all other exceptions propagate.
            StreamWriter writer = null;
            MemoryStream memStream = new MemoryStream(0);
            try
            {
                writer = new StreamWriter(memStream);
                XmlSerializer serializer = new XmlSerializer(ObjType);
                serializer.Serialize(writer, ObjectData);


                // GetBuffer holds spare capacity, so only Length bytes are copied; for example, a
                // 300-byte XML in a 512-byte buffer gives a 300-byte array.
                Byte[] DataStreamToSendToPC = new Byte[memStream.Length];
                System.Array.Copy(memStream.GetBuffer(), DataStreamToSendToPC, DataStreamToSendToPC.Length);
                writer.Close();
                memStream.Close();

                if (bUsingCompression)
                {
                    StreamZipCompress.StreamCompress compress = new StreamZipCompress.StreamCompress();
                    MemoryStream CompressedMemStream = compress.Deflate(DataStreamToSendToPC);

                    // GetBuffer returns the whole internal buffer, so the array can be longer than
                    // the compressed data.
                    return CompressedMemStream.GetBuffer();
                }
                else
                {
                    return DataStreamToSendToPC;
                }

            }
            catch (FileNotFoundException e)
            {
                // Shows a message box and returns null to the caller.
                System.Windows.Forms.MessageBox.Show("SerializeBytes: FileNotFoundException: " + e.Message);
                return null; 
            }
        }

        /// <summary>
        /// converts the convert object &quot;ObjectData&quot; of type &quot;ObjType&quot;
        /// to a string containing the information in XML format
        /// </summary>
        /// <param name="ObjType">The type of the object to convert (does not necesarily need to 
        /// match the type of the object being passed in</param>
        /// <param name="ObjectData">The object whose contents we want to serialize</param>
        /// <returns>ASCII string</returns>
        public static string Serialize(Type ObjType, Object ObjectData)
        {
            // Returns the XML, deflated when compression is on, as a string; any exception yields
            // an empty string.
            StreamWriter writer = null;
            MemoryStream memStream = new MemoryStream();
            try
            {
                writer = new StreamWriter(memStream);
                XmlSerializer serializer = new XmlSerializer(ObjType);
                serializer.Serialize(writer, ObjectData);

                string MsgToSend = string.Empty;

                // data compression
                if (bUsingCompression)
                {
                    StreamZipCompress.StreamCompress compress = new StreamZipCompress.StreamCompress();
                    MemoryStream CompressedMemStream = compress.Deflate(memStream.ToArray());
                    // null bytes are causing problems even with Base 64 encoding of URL-unsafe chars, so a one-char-per-byte encoding (Latin-1) is used instead
                    MsgToSend = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(CompressedMemStream.GetBuffer(), 0, (int)CompressedMemStream.Length);
                }
                else
                {
                    // Plain branch: only Length bytes are decoded as ASCII.
                    MsgToSend = System.Text.Encoding.ASCII.GetString(memStream.GetBuffer(), 0, (int)memStream.Length);
                }

                writer.Close();
                memStream.Close();
                return MsgToSend;
            }
            catch (Exception)
            {
                return string.Empty;
            }
            finally
            {
            }
        }

        /// <summary>
        /// Converts the serialized stream back into its equivalent C# object.
        /// </summary>
        /// <param name="ObjType">The type of object we are expecting to get</param>
        /// <param name="MsgData">The data stream from the remote application</param>
        /// <returns>Returned object that needs to be converted</returns>
        public static object Deserialize(Type ObjType, byte[] MsgData, TimeSpan Timeout)
        {
            object ReturnedObj = null;
            try
            {
                XmlSerializer Serial = new XmlSerializer(ObjType);
                StreamReader reader = null;

                MemoryStream memStream = new MemoryStream(MsgData);
                // inflate the received data
                if (bUsingCompression)
                {
                    // The size 32 is a starting buffer passed by ref; Inflate supplies the final
                    // array.
                    byte[] InflatedData = new byte[32];
                    StreamZipCompress.StreamCompress compress = new StreamZipCompress.StreamCompress();
                    {
                        compress.Inflate(memStream, ref InflatedData, Timeout);
                        memStream.Dispose();
                        memStream = new MemoryStream(InflatedData);
                    }
                }
                reader = new StreamReader(memStream);
                ReturnedObj = Serial.Deserialize(reader.BaseStream);
                reader.Close();
                memStream.Close();
            }
            // pass up the exception if timeout...
            catch (TimeoutException e)
            {
                throw e;
            }
            catch (Exception)
            {
                return ReturnedObj;
            }
            return ReturnedObj;
        }

        public static object Deserialize(Type ObjType, byte[] MsgData)
        {
            // Without a timeout argument, the wait is unlimited.
            return Deserialize(ObjType, MsgData, TimeSpan.MaxValue);
        }

        /// <summary>
        /// Converts the serialized stream back into its equivalent C# object.
        /// </summary>
        /// <param name="ObjType">The type of object we are expecting to get</param>
        /// <param name="MsgData">The data stream from the remote application</param>
        /// <returns>Returned object that needs to be converted</returns>
        public static object Deserialize(Type ObjType, String MsgData)
        {
            object ReturnedObj = null;
            try
            {
                if (bUsingCompression)
                {
                    byte[] DataRecv = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(MsgData.ToCharArray());
                    return Deserialize(ObjType, DataRecv);
                }
                else
                {
                    StringReader stream = new StringReader(MsgData);
                    XmlTextReader xmlreader = new XmlTextReader(stream);
                    // External resources are not resolved while reading plain XML.
                    xmlreader.XmlResolver = null;
                    XmlSerializer serial = new XmlSerializer(ObjType);
                    ReturnedObj = serial.Deserialize(xmlreader);

                    xmlreader.Close();
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return ReturnedObj;
        }

        // sql server and .net give different results when datetime values are nulls.
        // sql server returns null for the date info
        // .net returns 12:00:00 for the time info.
        public static string ConvertWithoutDateTimeTZ(string xmlString)  
        {
            // The match is the date, time, optional one to seven fraction digits, sign and hh:mm
            // offset.
            string pattern = @"(?<DATE>\d{4}-\d{2}-\d{2})(?<TIME>T\d{2}:\d{2}:\d{2})((-|\+)|(.\d{7}(-|\+))|(.\d{6}(-|\+))|(.\d{5}(-|\+))|(.\d{4}(-|\+))|(.\d{3}(-|\+))|(.\d{2}(-|\+))|(.\d{1}(-|\+)))(?<HOUR>\d{2})(?<LAST>:\d{2})";
            return Regex.Replace(xmlString, pattern, new MatchEvaluator(getDateTimeWithoutTZ));
        }

        /// <summary>
        /// Reads the first table of the XML after the offset rewrite; an XML with no tables throws.
        /// </summary>
        private static DataTable convertStringToDataTable(string xmlString)
        {
            string replacedString = Regex.Replace(xmlString, @"(?<DATE>\d{4}-\d{2}-\d{2})(?<TIME>T\d{2}:\d{2}:\d{2}.\d{7}-)(?<HOUR>\d{2})(?<LAST>:\d{2})", new MatchEvaluator(getHourOffset));
            DataSet returnDS = new DataSet();

            StringReader sr = new StringReader(replacedString);
            returnDS.ReadXml(sr);
            return returnDS.Tables[0];
        }
        //we currently return a date and time in the following format:
        //2007-07-10T00:00:00-04:00
        private static string getDateTimeWithoutTZ(Match m)
        {
            string resultString = m.Value;
            string returnString = resultString;

            //strip off the offset after the datetime
            if (resultString.Length > 25)
                returnString = resultString.Substring(0, Math.Min(23, resultString.Length - 6));
            else if (resultString.Length > 19)
                returnString = resultString.Substring(0, 19);


            return returnString;
        }

        /// <summary>
        /// Group names here are lowercase while the pattern defines DATE, TIME, HOUR and LAST.
        /// </summary>
        private static string  getHourOffset(Match m)
        {
            DateTime givenTime = DateTime.Parse(m.Result("${date}"));
            DateTime GMTTime = givenTime.ToUniversalTime();

            // The hour difference between UTC and local time can be negative, and the "0#" format
            // then keeps the sign.
            int offset = GMTTime.Hour - givenTime.Hour;
            int givenHour = int.Parse(m.Result("${hour}"));
            // givenHour cancels out, so the value written is the offset alone.
            string hourString = (givenHour + (offset - givenHour)).ToString("0#");

            return m.Result("${date}${time}" + hourString + "${last}");
        }
    }
}
