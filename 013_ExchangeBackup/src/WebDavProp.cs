/*
 * Reads and writes MAPI properties of Exchange store items over WebDAV, using the credentials
 * given at construction. Both methods first turn a store path into a WebDAV URL on
 * Configuration.WebDavHost, then send an XML request body and parse the XML reply. GetResponseXml
 * sends a SEARCH for a group item by display name and retries busy or empty replies with a growing
 * delay. SetResponseXml sends a single PROPPATCH and checks every per-property status in a
 * multistatus reply. Neither method changes the fields set in the constructor, so calls may be
 * made in any order.
 */
using System;
using System.Net;
using System.IO;
using System.Xml;
using System.Security;
using System.Text;

namespace ExchangeBackup
{
	/// <summary>
        	/// Class to read and update MAPI properties of Ms Exchange Server items
        	/// through WebDav requests.
        	/// </summary>
        	public class WebDavProp
        	{
                        /// <summary>
                        /// Highest retry counter GetResponseXml tolerates: with 10, a request is
                        /// sent at most 11 times, sleeping 1, 2, ... 10 seconds between attempts,
                        /// 55 seconds in all.
                        /// </summary>
                        private const int maxAttemptCount = 10;
            		ICredentials credentials;
            		string mailBoxUri;
		        /// <summary>
		        /// Only stores the arguments; the credentials are attached to every request that
		        /// both methods build.
		        /// </summary>
		        public WebDavProp(string uri, ICredentials userCredentials)
        		{
                	        mailBoxUri = uri;
                	        credentials = userCredentials;
        		}

                        /// <summary>
                        /// Returns the inner XML of the MAPI property propName on the group item
                        /// whose display name matches, searching the folder that UriPath maps to.
                        /// </summary>
                        public string GetResponseXml(string displayName, string UriPath,string propName)
			{
                            
                            //Variables for Web Transfer.
                    	    string uriPath;
                            // Only the case-sensitive markers /MBX/ and /public folders/ are
                            // recognized, and each must come after the first character, because
                            // IndexOf > 0 rejects a match at position 0.
                            if (UriPath.IndexOf("/MBX/") > 0)
                            {
                                uriPath = "http://" + Configuration.WebDavHost + "/exchange/" + UriPath.Substring(UriPath.IndexOf("/MBX/") + 5);
                            }
                            else if (UriPath.IndexOf("/public folders/") > 0)
                            {
                                // Same mapping for public folders: the 16-character marker /public
                                // folders/ is replaced by /public/ on the WebDAV host.
                                uriPath = "http://" + Configuration.WebDavHost + "/public/" + UriPath.Substring(UriPath.IndexOf("/public folders/") + 16);
                            }
                            else
                            {
                                throw new Exception("Bad Uri:" + UriPath);
                            }

                    	    HttpWebRequest req = null;
                    	    Stream reqStream;
                    	    Stream respStream;
                    	    HttpWebResponse resp;
                            string propValue;
                            // Quotes are doubled for the SQL string literal first and the result
                            // is then XML-escaped for the request body, so A'B & C is sent as A''B
                            // &amp; C. A null name stays null and is concatenated as an empty
                            // literal.
                            string queryDisplayName = displayName == null ? null : SecurityElement.Escape(displayName.Replace("'", "''"));
                    
			    //Initialize Web Transfer
                            int attemptCount=0;
                            // The loop is left only through break after a successful parse, or by
                            // throwing; attemptCount counts the failed attempts that are allowed
                            // to retry.
                            while (true)
                            {
                                try
                                {
                            	     if ((attemptCount) > 0)
                        		   {
                        	                        // The delay grows linearly: the second attempt waits
                        	                        // 1 second, the third waits 2 seconds, and so on.
                        	                        System.Threading.Thread.Sleep(attemptCount * 1000);
                                    }
                                    resp = null;
                                    req = null;
                                    //Build WebDAV query packet
                                    req = (HttpWebRequest)WebRequest.Create(uriPath);
                                    req.Credentials = credentials;
                                    req.Method = "SEARCH";
                                    req.ContentType = "text/xml";
                                    req.Headers.Add("Translate", "F");
                                    // The SELECT aliases the MAPI property to propName so the
                                    // reply carries an element with that tag name, which the
                                    // lookup after parsing depends on. The search is limited to
                                    // items of content class group with the escaped display name.
                                    string reqBody = "<?xml version=\"1.0\"?>"
                        		                     + "<d:searchrequest xmlns:d=\"DAV:\"><d:sql>"
                        		                     + "SELECT \"http://schemas.microsoft.com/mapi/"+propName+"\" as " + propName +
                                                             " FROM \"" + uriPath +
                                                             "\" WHERE \"DAV:contentclass\" = 'urn:content-classes:group' " +
                                                             " and \"DAV:displayname\" = '" + queryDisplayName + "'" +
                        		                     "</d:sql></d:searchrequest>";

                                    // ContentLength must be the UTF-8 byte count, which differs
                                    // from the string length once the body holds non-ASCII
                                    // characters.
                                    byte[] reqArray = Encoding.UTF8.GetBytes(reqBody);
                                    req.ContentLength = reqArray.Length;

                                    //Send WebDAV query packet
                                    reqStream = req.GetRequestStream();
                                    reqStream.Write(reqArray, 0, reqArray.Length);
                                    reqStream.Close();
                                    reqStream = null;

                                    //Recieve response
                                    resp = (HttpWebResponse)req.GetResponse();
								// A null response is sent into the NullReferenceException handler
								// below, so it is retried like an empty result.
								if (resp != null)
								{
                                    respStream = resp.GetResponseStream();

                                    //Convert response to XML
                                    XmlDocument xmlResp = new XmlDocument();
                                    xmlResp.Load(respStream);

                                    respStream.Close();
                                    resp.Close();
                                    resp = null;
                                    req = null;
                                    // If no element with that tag name comes back, the XmlNodeList
                                    // indexer yields null and reading InnerXml throws
                                    // NullReferenceException. The handler below also counts that
                                    // as a retryable attempt.
                                    propValue = xmlResp.GetElementsByTagName(propName)[0].InnerXml;
									break; 
								}
                                else
                                    throw new NullReferenceException();
                                }
                                //request failed. Server busy because of multiple requests. LoginDenied and StatusCode.BadRequest =400
                                //Will retry to send the request.
                                catch (System.Net.WebException webEx)
                                {
                                    req.Abort();
                                    // A WebException without a response, such as a connection
                                    // failure, is rethrown unchanged and is not retried.
                                    HttpWebResponse webResponse = (HttpWebResponse)webEx.Response;
                                    if (webResponse == null)
                                        throw webEx;

                                    // Only 400 Bad Request is retried; every other status fails at
                                    // once, wrapped with the URI and the method.
                                    switch (webResponse.StatusCode)
                                    {
                                        //Bad Request
                                        case (HttpStatusCode.BadRequest):
                                            webResponse.Close();
                                            attemptCount++;
                                            if (attemptCount > maxAttemptCount)
                                                throw new Exception("Failed to get XML response. Uri " + uriPath + ". Request method " + req.Method, webEx);
                                            // Breaks only out of the switch, so the while loop
                                            // sends the request again.
                                            break;
                                        default:
                                            throw new Exception("Failed to get XML response. Uri " + uriPath + ". Request method " + req.Method, webEx);
                                    }
                                }
                                catch (NullReferenceException nullRefEx)
                                {
                                	// After the 11th empty or null result, the original
                                	// NullReferenceException propagates instead of a wrapped one.
                                	attemptCount++;
                                	if (attemptCount > maxAttemptCount)
                                		throw nullRefEx;
                                	
                            	}
                                catch (Exception ex)
                                {
                            		// Any other failure, such as malformed XML in the reply, ends
                            		// the loop at once. Exceptions thrown from the earlier catch
                            		// blocks are not caught here.
                            		throw new Exception("Failed to get XML response. Uri " + uriPath + ". Request method " + req.Method, ex);
                                }
							}
							return propValue;
						}
		
		/// <summary>
		/// Writes propValue into the MAPI property propName of the item at UriPath with one
		/// PROPPATCH and no retry. It throws if the server rejects the request or rejects any
		/// property status.
		/// </summary>
		public void SetResponseXml(string UriPath, string propName, string propValue)
        {
            //Variables for Web Transfer.
            string uriPath;
            // Unlike GetResponseXml, the markers are matched without regard to case, though the
            // suffix keeps its original casing. A path whose marker starts at position 0 is still
            // rejected.
            if (UriPath.ToUpper().IndexOf("/MBX/") > 0)
            {
                uriPath = "http://" + Configuration.WebDavHost + "/exchange/" + UriPath.Substring(UriPath.ToUpper().IndexOf("/MBX/") + 5);
            }
            else if (UriPath.ToLower().IndexOf("/public folders/") > 0)
            {
                uriPath = "http://" + Configuration.WebDavHost + "/public/" + UriPath.Substring(UriPath.ToLower().IndexOf("/public folders/") + 16);
            }
            else
            {
                throw new Exception("Bad Uri: " + UriPath);
            }


            HttpWebRequest req = null;
            Stream reqStream;
            Stream respStream;
            HttpWebResponse resp;

            //Initialize Web Transfer



            try
            {
                resp = null;
                req = null;
                //Build WebDAV query packet

                req = (HttpWebRequest)WebRequest.Create(uriPath);
                req.Credentials = credentials;
                req.Method = "PROPPATCH";
                req.ContentType = "text/xml";
                // propValue is inserted verbatim as element content typed mv.bin.base64, so the
                // caller must pass text that is already valid inside that element. propName
                // likewise becomes the element name in the MAPI namespace.
                string reqBody =
        "<?xml version=\"1.0\"?><a:propertyupdate xmlns:a=\"DAV:\" "
        + "xmlns:d=\"http://schemas.microsoft.com/mapi/\" "
        + "xmlns:b=\"urn:uuid:c2f41010-65b3-11d1-a29f-00aa00c14882/\" "
        + "xmlns:c=\"xml:\">"
        + "<a:set><a:prop><d:" + propName +" b:dt=\"mv.bin.base64\">"
        + propValue + "</d:" + propName + "></a:prop></a:set></a:propertyupdate>";

                byte[] reqArray = Encoding.UTF8.GetBytes(reqBody);
                req.ContentLength = reqArray.Length;

                //Send WebDAV query packet
                reqStream = req.GetRequestStream();
                reqStream.Write(reqArray, 0, reqArray.Length);
                reqStream.Close();
                reqStream = null;

                //Recieve response
                resp = (HttpWebResponse)req.GetResponse();
				if (resp != null)
				{
                    // A 207 Multi-Status reply carries one status per property; any other success
                    // code is accepted without reading the body.
                    if (resp.StatusCode == (HttpStatusCode)207)
                    {
                        respStream = resp.GetResponseStream();
                        //Convert response to XML
                        XmlDocument xmlResp = new XmlDocument();
                        xmlResp.Load(respStream);

                        respStream.Close();
                        resp.Close();
                        foreach (XmlNode statusNode in xmlResp.GetElementsByTagName("status", "DAV:"))
                        {
                            // A status reads like HTTP/1.1 200 OK, and the second token must start
                            // with 2. So HTTP/1.1 403 Forbidden, or a status with fewer than two
                            // tokens, fails the whole update.
                            string[] statusParts = statusNode.InnerText.Trim().Split(' ');
                            // The exception thrown here is caught by the general handler below and
                            // wrapped again with the URI and the method.
                            if (statusParts.Length < 2 || !statusParts[1].StartsWith("2"))
                                throw new Exception("Failed. update property. Uri " + uriPath +
                                  ". Property name " + propName + ". Property Value:" + propValue +
                                  ". Response Body: " + xmlResp.InnerXml);
                        }

                    }
                    else
                    {
                        resp.Close();
                    }
					
				}
                else
                    throw new NullReferenceException();

            }
            //request failed. Server busy because of multiple requests. LoginDenied and StatusCode.BadRequest =400
            catch (System.Net.WebException webEx)
            {
                req.Abort();
                HttpWebResponse webResponse = (HttpWebResponse)webEx.Response;
                if (webResponse == null)
                    throw webEx;

                // Unlike the SEARCH path, 400 is not retried here. Both branches throw the same
                // wrapped exception, and the 400 branch closes the error response first.
                switch (webResponse.StatusCode)
                {
                    //Bad Request
                    case (HttpStatusCode.BadRequest):
                        webResponse.Close();
                        throw new Exception("Failed to get XML response. Uri " + uriPath + ". Request method " + req.Method, webEx);

                    default:
                        throw new Exception("Failed to get XML response. Uri " + uriPath + ". Request method " + req.Method, webEx);
                }
            }
            catch (NullReferenceException nullRefEx)
            {
                // A null response is rethrown as it is rather than wrapped.
                throw nullRefEx;
            }
            catch (Exception ex)
            {
                // The message says XML response even for this update, and the PROPPATCH method
                // name is appended.
                throw new Exception("Failed to get XML response. Uri " + uriPath + ". Request method " + req.Method, ex);
            }

        }
        }
}
