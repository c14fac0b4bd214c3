/*
 * Abstract base for a device's calibration. It reads calibration names and data for one device ID
 * from an XML configuration file, keeps the names in a CalListModel and writes edited calibrations
 * back. The constructor stores the identifiers and calls the subclass's buildCalList and
 * calCurveFit, which use refreshCalList and parseInfoFromXML to fill calList and cal, as
 * TemperatureDeviceInfo does. selectCal, removeCalibration and the calibrationData setter change
 * the selection, reparse or rewrite the file, refit through calCurveFit and record the chosen name
 * in the application settings.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Globalization;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    public abstract class DeviceInfo
    {
        /// <summary>
        /// Names available for this device type; refreshCalList creates it or clears it.
        /// </summary>
        protected CalListModel calList;
        /// <summary>
        /// The currently loaded calibration; parseInfoFromXML replaces it when it reads a CalData
        /// element with NumPoints.
        /// </summary>
        protected CalData cal;
        /// <summary>
        /// Path of the XML configuration file; every read and write opens the file by this path.
        /// </summary>
        protected string deviceConfigURL = null;

        /// <summary>
        /// Red and IR baseline levels, read whenever present and written only for SPO2; later
        /// parses do not reset them, so a calibration without them keeps earlier values.
        /// </summary>
        protected Pair<int, int> redIRLvls = new Pair<int, int>(0, 0);
        /// <summary>
        /// Device type such as "SPO2", "CO2" or "Temperature"; it is matched against each
        /// Calibration's Name attribute and selects the type-specific branches below.
        /// </summary>
        protected string deviceInfoType = "";
        /// <summary>
        /// xCalPtName and yCalPtName are the CalPoint attribute names that hold each point's x and
        /// y values.
        /// </summary>
        protected string xCalPtName = "";
        protected string yCalPtName = "";
        protected string deviceID = "";
        /// <summary>
        /// Read from ScaleFactor; it stays -1 until a calibration supplies one and, like redIRLvls,
        /// later parses do not reset it.
        /// </summary>
        protected int scalingFactor = -1;
        /// <summary>
        /// Coefficient count from NumCoeffs; parseInfoFromXML resets it to 0 first, so a
        /// calibration lacking NumCoeffs fails its final check.
        /// </summary>
        protected int numCoeffs = 0;

        /// <summary>
        /// Called from the constructor, after each reparse in selectCal and whenever cal is
        /// replaced.
        /// </summary>
        protected abstract void calCurveFit();
        public abstract string calCoeffs {get; }
        protected abstract void buildCalList();
        
        /// <summary>
        /// buildCalList and calCurveFit run from this constructor, before any derived constructor
        /// body, so they cannot rely on state that a derived constructor sets.
        /// </summary>
        public DeviceInfo(string devName, 
            string deviceConfigURL, 
            string devInfoType,
            string xCalPtDesc,
            string yCalPtDesc)
        {
            try
            {
                this.deviceConfigURL = deviceConfigURL;
                this.deviceInfoType = devInfoType;
                this.xCalPtName = xCalPtDesc;
                this.yCalPtName = yCalPtDesc;
                this.deviceID = devName;
                this.buildCalList();
                this.calCurveFit();
                Console.WriteLine(this.calCoeffs);
            }
            catch (CalException e) { throw e; }
        }

        /// <summary>
        /// Quotes a value for an XPath expression: single quotes when it has none, double quotes
        /// when it has no double quote, otherwise a concat of pieces. For a'b"c the result is
        /// concat('a',"'",'b"c'), and null becomes ''.
        /// </summary>
        private static string xpathLiteral(string value)
        {
            value = value ?? "";
            if (!value.Contains("'")) { return "'" + value + "'"; }
            if (!value.Contains("\"")) { return "\"" + value + "\""; }
            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }

        /// <summary>
        /// Reads forward to a Device element whose first attribute is ID with value devID and
        /// returns true with the reader on that attribute, or stops at the end of Devices and
        /// returns false. A matching ID that is not the first attribute is not found, and any read
        /// error also yields false.
        /// </summary>
        private Boolean seekDevice(XmlTextReader reader, String devID)
        {
            Boolean found = false;
            Boolean deviceFlag = false;
            try
            {
                while (!found)
                {
                    reader.Read();

                    if (reader.NodeType.Equals(XmlNodeType.EndElement) && reader.Name.Equals("Devices"))
                    {
                        found = true;
                        deviceFlag = false;
                    }

                    if (!found && reader.NodeType == XmlNodeType.Element && reader.Name.Equals("Device"))
                    {
                        reader.MoveToNextAttribute();
                        if (reader.Name.Equals("ID") && reader.Value.Equals(devID))
                        {
                            deviceFlag = true;
                            found = true;
                        }
                    }
                }
                return deviceFlag;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// From the current position to the end of the device, finds the Calibration whose Name is
        /// this device type and whose Type is the selected calibration; attribute order must be
        /// Name then Type.
        /// </summary>
        private Boolean seekCal(XmlTextReader reader)
        {
            Boolean found = false;
            Boolean calFlag = false;
            try
            {
                // Stopping at the end of a Device keeps the search from moving into the next
                // device's calibrations.
                while (!found)
                {
                    reader.Read();

                    if (reader.NodeType.Equals(XmlNodeType.EndElement) && (reader.Name.Equals("Devices") || reader.Name.Equals("Device")))
                    {
                        found = true;
                        calFlag = false;
                    }

                    if (!found && reader.NodeType == XmlNodeType.Element && reader.Name.Equals("Calibration"))
                    {
                        reader.MoveToNextAttribute();
                        if (reader.Name.Equals("Name") && reader.Value.Equals(this.deviceInfoType))
                        {
                            reader.MoveToNextAttribute();
                            if (reader.Name.Equals("Type") && reader.Value.Equals(this.calList.selectedCalibration))
                            {
                                calFlag = true;
                                found = true;
                            }
                        }
                    }
                }

                return calFlag;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Rebuilds calList from the file. It keeps or creates the model, then adds the Type of
        /// every Calibration under this device whose Name is this device type. Finally it restores
        /// the selection saved in the settings for the device type.
        /// </summary>
        protected void refreshCalList()
        {
            XmlTextReader reader = null;
            try
            {
                // Create some calibrations...
                if (this.calList == null) { this.calList = new CalListModel("Default"); }
                else { this.calList.clear(); }

                if (!File.Exists(this.deviceConfigURL))
                {
                    throw new FileNotFoundException("File " + this.deviceConfigURL + " not found.");
                }
                
                reader = new XmlTextReader(this.deviceConfigURL);
                // A null XmlResolver stops the reader from resolving external resources such as
                // DTDs.
                reader.XmlResolver = null;

                // When the device ID is absent, the list keeps only the default and the sentinel,
                // and the selection step below still runs.
                if (this.seekDevice(reader, this.deviceID))
                {
                    bool moreCalFlag = false;
                    // Reads to the end of this Device, so only its own Calibration elements are
                    // picked up.
                    while (!moreCalFlag)
                    {
                        reader.Read();
                        if (reader.NodeType.Equals(XmlNodeType.EndElement) && (reader.Name.Equals("Devices") || reader.Name.Equals("Device")))
                        {
                            moreCalFlag = true;
                        }

                        if (!moreCalFlag && reader.NodeType == XmlNodeType.Element && reader.Name.Equals("Calibration"))
                        {
                            reader.MoveToNextAttribute();
                            if (reader.Name.Equals("Name") && reader.Value.Equals(this.deviceInfoType))
                            {
                                reader.MoveToNextAttribute();
                                if (reader.Name.Equals("Type"))
                                {
                                    // add leaves the selection index alone because setSelected
                                    // defaults to false.
                                    this.calList.add(reader.Value);
                                    Console.WriteLine("Added to calList: " + reader.Value);
                                }
                            }
                        }
                    }
                }

                reader.Close();
                // Restoring the saved name fails when that name is not in the list, and each
                // fallback then selects a fixed name. If that name is absent too, the exception
                // reaches the outer catch and becomes a CalException.
                if (this.deviceInfoType.Equals("SPO2"))
                {
                    try { this.calList.selectedCalibration = Properties.Settings.Default.SpO2Selection; }
                    catch { this.calList.selectedCalibration = "Default (Nellcor generic)"; }
                }
                else if (this.deviceInfoType.Equals("CO2"))
                {
                    try { this.calList.selectedCalibration = Properties.Settings.Default.CO2Selection; }
                    catch { this.calList.selectedCalibration = "Default"; }
                }
                else
                {
                    try { this.calList.selectedCalibration = Properties.Settings.Default.TemperatureSelection; }
                    catch { this.calList.selectedCalibration = "Default"; }
                }
            }
            catch (Exception e)
            {
                if (reader != null) { reader.Close(); }
                throw new CalException("Error building list of calibrations names from " + this.deviceConfigURL + " - " + e.Message);
            }
        }

        /// <summary>
        /// In the chained assignment the list's setter runs first and throws on an unknown name
        /// before cal.calName changes. On success both hold calName, the file is reparsed and the
        /// curve is refit. On any failure the list selection falls back to index 0 and the
        /// exception is rethrown.
        /// </summary>
        protected void selectCal(String calName)
        {
            try
            {
                this.cal.calName = this.calList.selectedCalibration = calName;
                this.parseInfoFromXML();
                this.calCurveFit();
            }
            catch (Exception e)
            {
                this.calList.setSelectedCalToDefault();
                throw e;
            }
        }

        /// <summary>
        /// Loads the selected calibration into cal, numCoeffs, scalingFactor and redIRLvls. It
        /// seeks the Device, then the Calibration whose Name is this device type and whose Type is
        /// the selected name, and reads child elements until that Calibration or Devices ends. A
        /// selected name containing "Default" is read from the Device whose ID is "Default" instead
        /// of this device's ID.
        /// </summary>
        protected void parseInfoFromXML()
        {
            int expectedNumPts = 0;
            this.numCoeffs = 0;
            if (!File.Exists(this.deviceConfigURL))
            {
                throw new FileNotFoundException("File " + this.deviceConfigURL + " not found.");
            }

            XmlTextReader reader = new XmlTextReader(this.deviceConfigURL);
            reader.XmlResolver = null;
            bool calDataFoundFlag;
            if (this.calList.selectedCalibration.Contains("Default")) 
            { 
                calDataFoundFlag = this.seekDevice(reader, "Default"); 
            }
            else { calDataFoundFlag = this.seekDevice(reader, this.deviceID); }

            if (!calDataFoundFlag)
            {
                reader.Close();
                throw new CalException("Cannot locate " + this.deviceID + " in " + this.deviceConfigURL);
            }

            // seekCal continues from the Device found above, so it only looks inside that Device.
            calDataFoundFlag = this.seekCal(reader);
            if (!calDataFoundFlag)
            {
                reader.Close();
                throw new CalException("Cannot locate " + this.deviceInfoType + " " + this.calList.selectedCalibration + " calibration in " + this.deviceConfigURL);
            }

            try
            {
                bool doneReadingCalDataFlag = false;
                while (!doneReadingCalDataFlag)
                {
                    reader.Read();
                    // The Calibration end tag stops the loop, so elements after it are not read,
                    // even inside the same Device.
                    if (reader.NodeType.Equals(XmlNodeType.EndElement))
                    {
                        if (reader.Name.Equals("Devices") || reader.Name.Equals("Calibration"))
                        {
                            doneReadingCalDataFlag = true;
                        }
                    }

                    if (!doneReadingCalDataFlag && reader.NodeType == XmlNodeType.Element)
                    {
                        string id = reader.Name;
                        string attribute1Name = "";
                        string attribute1Val = "";
                        string attribute2Name = "";
                        string attribute2Val = "";
                        // Only these elements have attributes read: the first one, plus a second
                        // for CalPoint. CalPoint's x and y must therefore be its first two
                        // attributes.
                        if (id.Equals("CalData") || id.Equals("CalPoint") || id.Equals("Calibration"))
                        {
                            reader.MoveToNextAttribute();
                            attribute1Name = reader.Name;
                            attribute1Val = reader.Value;
                            if (id.Equals("CalPoint"))
                            {
                                reader.MoveToNextAttribute();
                                attribute2Name = reader.Name;
                                attribute2Val = reader.Value;
                            }
                        }

                        // Steps to the node after the start tag, normally the element's text,
                        // whose trimmed value becomes xmlVal.
                        reader.Read();
                        string xmlVal = reader.Value.Trim();
                        if (id != "")
                        {
                            var msg = "Parsed: " + id;
                            if (xmlVal != "") { msg += (" = " + xmlVal); }
                            if (attribute1Name != "") { msg += (", " + attribute1Name + "=" + attribute1Val); }
                            if (attribute2Name != "") { msg += (", " + attribute2Name + "=" + attribute2Val); }
                            Console.WriteLine(msg);
                        }

                        if (id.Equals("NumCoeffs"))
                        {
                            this.numCoeffs = System.Convert.ToInt32(xmlVal, System.Globalization.CultureInfo.InvariantCulture);
                        }
                        // Scaling factor is present only for SpO2 cal curves
                        else if (id.Equals("ScaleFactor"))
                        {
                            this.scalingFactor = System.Convert.ToInt32(xmlVal, System.Globalization.CultureInfo.InvariantCulture);
                        }
                        // Red and IR Raw baseline values are present only for SpO2 cal curves
                        else if (id.Equals("Red"))
                        {
                            this.redIRLvls.item1 = System.Convert.ToInt32(xmlVal, System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else if (id.Equals("IR"))
                        {
                            this.redIRLvls.item2 = System.Convert.ToInt32(xmlVal, System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else if (id.Equals("CalData"))
                        {
                            // When the first attribute is not NumPoints, no new CalData is made,
                            // and later CalPoints go into whatever cal already held.
                            if (attribute1Name.Equals("NumPoints"))
                            {
                                expectedNumPts = System.Convert.ToInt32(attribute1Val, System.Globalization.CultureInfo.InvariantCulture);
                                // NumPoints only sets the new list's capacity; the point count
                                // comes from the CalPoints actually read.
                                this.cal = new CalData(this.calList.selectedCalibration, new List<Common.NumericPair<double>>(expectedNumPts));
                            }
                        }
                        else if (id.Equals("CalPoint"))
                        {
                            double xVal = 0.0;
                            double yVal = 0.0;
                            // The attributes can match the configured x and y names in either
                            // order; a value whose attribute matches neither name stays at 0.0.
                            if (attribute1Name.Equals(this.xCalPtName))
                            {
                                // The invariant culture makes numbers parse with '.' decimals
                                // whatever the machine's locale.
                                xVal = System.Convert.ToDouble(attribute1Val, System.Globalization.CultureInfo.InvariantCulture);
                            }
                            else if (attribute1Name.Equals(this.yCalPtName))
                            {
                                yVal = System.Convert.ToDouble(attribute1Val, System.Globalization.CultureInfo.InvariantCulture);
                            }

                            if (attribute2Name.Equals(this.xCalPtName))
                            {
                                xVal = System.Convert.ToDouble(attribute2Val, System.Globalization.CultureInfo.InvariantCulture);
                            }
                            else if (attribute2Name.Equals(this.yCalPtName))
                            {
                                yVal = System.Convert.ToDouble(attribute2Val, System.Globalization.CultureInfo.InvariantCulture);
                            }
                            // The value XMLHelper reads here, less one, is the list position.
                            // List.Insert throws when that position exceeds the current count, so
                            // points numbered 1, 2, 3 in document order fill the list in sequence.
                            int index = XMLHelper.getXMLIntVal(reader) - 1;
                            this.cal.calData.Insert(index,
                                    new NumericPair<double>(xVal, yVal));
                        }
                    }
                }
                reader.Close();
            }
            catch (Exception e)
            {
                reader.Close();
                // Any parse error, such as a bad number, is rethrown as a plain Exception naming
                // the reader's last node, not as a CalException.
                throw new Exception("Cannot configure " + this.deviceInfoType +
                    " device information when reading " + this.deviceConfigURL +
                     " at " + reader.Name + "->" + reader.Value + "(" + e.Message + ")");
            }
            // Success needs a positive NumCoeffs, a cal and at least one point; otherwise a
            // CalException is thrown.
            if (this.numCoeffs <= 0 || this.cal == null || this.cal.calData.Count <= 0)
            {
                throw new CalException("Cannot locate " + this.deviceInfoType + " calibration data in " + this.deviceConfigURL);
            }
        }

        /// <summary>
        /// Removes the Calibration under this device whose Name is the device type and whose Type
        /// is cal.calName. When either node is missing, the resulting exception passes to the
        /// caller.
        /// </summary>
        private void rmCalData(XmlDocument xmldoc)
        {
            try
            {
                var xpath = "/Devices/Device[@ID = {0}]/Calibration[@Name = {1} and @Type = {2}]";
                xpath = String.Format(xpath, xpathLiteral(this.deviceID), xpathLiteral(this.deviceInfoType), xpathLiteral(this.cal.calName));
                XmlNode xnode = xmldoc.SelectSingleNode(xpath);

                xpath = "/Devices/Device[@ID = " + xpathLiteral(this.deviceID) + "]";
                xmldoc.SelectSingleNode(xpath).RemoveChild(xnode);
            }
            catch { throw; }
        }

        /// <summary>
        /// Order matters here. remove updates the list's selection and throws on an unknown name
        /// before the file is touched. cal.calName is then set to the removed name because
        /// rmCalData matches on it, and the file is saved. Next the new selection is loaded through
        /// selectCal and stored in the settings before refreshCalList, whose restore step reads
        /// that setting.
        /// </summary>
        public void removeCalibration(String calName)
        {
            // remove name from cal list
            try
            {
                this.calList.remove(calName);
                this.cal.calName = calName;
                
                var docroot = new System.Xml.XmlDocument();
                docroot.XmlResolver = null;
                docroot.Load(this.deviceConfigURL);
                this.rmCalData(docroot);
                docroot.Save(this.deviceConfigURL);
                this.selectCal(this.calList.selectedCalibration);
                if (this.deviceInfoType.Equals("SPO2")) { Properties.Settings.Default.SpO2Selection = this.cal.calName; }
                else if (this.deviceInfoType.Equals("CO2")) { Properties.Settings.Default.CO2Selection = this.cal.calName; }
                else if (this.deviceInfoType.Equals("Temperature")) { Properties.Settings.Default.TemperatureSelection = this.cal.calName; }
                this.refreshCalList();
            }
            catch { throw; }
        }

        /// <summary>
        /// Writes cal to the file as this device's Calibration for the current type, replacing any
        /// with the same Type. It then saves and rebuilds calList so that a new name appears in it.
        /// </summary>
        public void writeCalData()
        {
            var calArray = this.cal.calData;
            try
            {
                var docroot = new System.Xml.XmlDocument();
                docroot.XmlResolver = null;
                docroot.Load(this.deviceConfigURL);

                var xpath = "/Devices/Device[@ID = {0}]";
                xpath = String.Format(xpath, xpathLiteral(this.deviceID));
                XmlNode devListNode = docroot.SelectSingleNode(xpath);
                // Creates the Device element when this ID has none yet; the query below then fills
                // in devListNode.
                if (devListNode == null)
                {
                    System.Xml.XmlNode devices = docroot.SelectSingleNode("/Devices");
                    System.Xml.XmlNode dev = docroot.CreateElement("Device");
                    System.Xml.XmlAttribute devID = docroot.CreateAttribute("ID");
                    devID.Value = this.deviceID;
                    dev.Attributes.Append(devID);
                    devices.AppendChild(dev);
                }
                // Failure here is ignored so that saving a calibration with no earlier entry still
                // goes ahead.
                try { this.rmCalData(docroot); }
                catch { }
                
                // Amazingly, after the above delete we still have devListNode;
                // Strange, but the String.Format and SelectNodeValue seem to be required after removing cal
                xpath = "/Devices/Device[@ID = {0}]";
                xpath = String.Format(xpath, xpathLiteral(this.deviceID));
                // This query also finds a Device created above, since that element was never
                // stored in devListNode.
                devListNode = docroot.SelectSingleNode(xpath);

                System.Xml.XmlNode calNode = docroot.CreateElement("Calibration");      // Name of tag
                System.Xml.XmlAttribute calName = docroot.CreateAttribute("Name");     // Key1
                calName.Value = this.deviceInfoType.ToString();                          // Value1
                calNode.Attributes.Append(calName);

                System.Xml.XmlAttribute calType = docroot.CreateAttribute("Type");      // Key2
                calType.Value = this.cal.calName;                                       // Value2
                calNode.Attributes.Append(calType);

                System.Xml.XmlNode calMethod = docroot.CreateElement("Method");
                calMethod.InnerText = "Polynomial Fit";
                calNode.AppendChild(calMethod);

                System.Xml.XmlNode calNumCoeffs = docroot.CreateElement("NumCoeffs");   // NumCoeffs value
                // 7 is written when no coefficient count has been parsed.
                if (this.numCoeffs > 0)
                {
                    calNumCoeffs.InnerText = this.numCoeffs.ToString();
                }
                else { calNumCoeffs.InnerText = "7"; }
                calNode.AppendChild(calNumCoeffs);

                // Need scaling factor, Red and IR calibration levels for SpO2
                if (this.deviceInfoType.Equals("SPO2"))
                {
                    System.Xml.XmlNode calScaleFactor = docroot.CreateElement("ScaleFactor");
                    calScaleFactor.InnerText = this.scalingFactor.ToString(CultureInfo.InvariantCulture);
                    calNode.AppendChild(calScaleFactor);

                    System.Xml.XmlNode calRedCalVal = docroot.CreateElement("Red");
                    calRedCalVal.InnerText = this.redIRLvls.item1.ToString(CultureInfo.InvariantCulture);
                    calNode.AppendChild(calRedCalVal);

                    System.Xml.XmlNode calIRCalVal = docroot.CreateElement("IR");
                    calIRCalVal.InnerText = this.redIRLvls.item2.ToString(CultureInfo.InvariantCulture);
                    calNode.AppendChild(calIRCalVal);
                }

                XmlNode calDataNode = docroot.CreateElement("CalData");
                XmlAttribute calNumPts = docroot.CreateAttribute("NumPoints");          // Key3
                // The list's real size is written, and parseInfoFromXML reads it back as the
                // capacity hint.
                calNumPts.Value = calArray.Count.ToString(CultureInfo.InvariantCulture);                            // Value3
                calDataNode.Attributes.Append(calNumPts);

                // Attribute names depend on the device type; for Temperature they match
                // TemperatureDeviceInfo's Set_Deg_C and Meas_Deg_C, so parsing reads them back.
                // Any other type gets CalPoints with no attributes.
                for (int ii = 0; ii < calArray.Count; ++ii)
                {
                    XmlNode calPt = docroot.CreateElement("CalPoint");
                    if (this.deviceInfoType.Equals("CO2"))
                    {
                        System.Xml.XmlAttribute mmHg = docroot.CreateAttribute("Val_mmHg");
                        mmHg.Value = calArray[ii].item1.ToString(CultureInfo.InvariantCulture);
                        calPt.Attributes.Append(mmHg);
                        System.Xml.XmlAttribute flow = docroot.CreateAttribute("FlowVal");
                        flow.Value = calArray[ii].item2.ToString(CultureInfo.InvariantCulture);
                        calPt.Attributes.Append(flow);
                    }
                    else if (this.deviceInfoType.Equals("SPO2"))
                    {
                        System.Xml.XmlAttribute spO2Val = docroot.CreateAttribute("SpO2");
                        spO2Val.Value = calArray[ii].item1.ToString(CultureInfo.InvariantCulture);
                        calPt.Attributes.Append(spO2Val);
                        System.Xml.XmlAttribute ratioVal = docroot.CreateAttribute("Ratio");
                        ratioVal.Value = calArray[ii].item2.ToString(CultureInfo.InvariantCulture);
                        calPt.Attributes.Append(ratioVal);
                    }
                    else if (this.deviceInfoType.Equals("Temperature"))
                    {
                        System.Xml.XmlAttribute ratioVal = docroot.CreateAttribute("Set_Deg_C");
                        ratioVal.Value = calArray[ii].item1.ToString(CultureInfo.InvariantCulture);
                        calPt.Attributes.Append(ratioVal);
                        System.Xml.XmlAttribute ratioVal2 = docroot.CreateAttribute("Meas_Deg_C");
                        ratioVal2.Value = calArray[ii].item2.ToString(CultureInfo.InvariantCulture);
                        calPt.Attributes.Append(ratioVal2);
                    }
                    // The 1-based point number is written as text, matching the minus one applied
                    // when parsing.
                    calPt.InnerText = (ii + 1).ToString(CultureInfo.InvariantCulture);
                    calDataNode.AppendChild(calPt);
                }
                calNode.AppendChild(calDataNode);

                devListNode.AppendChild(calNode);

                docroot.Save(this.deviceConfigURL);
                // Saving before refreshCalList lets the refresh read the new Calibration's Type
                // from the file.
                this.refreshCalList();
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// Densifies sorted points by linear interpolation: each gap gets numPoints - 1 inner
        /// points, then its end point. With numPoints 5 and (0,0) to (10,20), the steps are 2 and
        /// 4, adding (2,4), (4,8), (6,12), (8,16) and then (10,20). n points become n +
        /// (n-1)(numPoints-1), and fewer than two points give an empty list.
        /// </summary>
        protected List<Common.NumericPair<double>> addLinearPoints(
            List<Common.NumericPair<double>> sortedCalData, int numPoints)
        {
            List<Common.NumericPair<double>> calDataCopy = new List<Common.NumericPair<double>>();
            for (int ii = 0; ii < (sortedCalData.Count - 1); ++ii)
            {
                Common.NumericPair<double> itemA = sortedCalData[ii];
                // Each inner point was added as the end of the gap before it.
                if (ii == 0) { calDataCopy.Add(itemA); }
                Common.NumericPair<double> itemB = sortedCalData[ii + 1];
                // add in numPoints equally spaced points in-between these two
                var step_X = (itemB.item1 - itemA.item1) / numPoints;
                var step_Y = (itemB.item2 - itemA.item2) / numPoints;
                
                var val_X = itemA.item1;
                var val_Y = itemA.item2;

                for (int jj = 0; jj < (numPoints - 1); ++jj)
                {
                    val_X += step_X;
                    val_Y += step_Y;
                    calDataCopy.Add(new Common.NumericPair<double>(val_X, val_Y));
                }
                calDataCopy.Add(itemB);
            }
            return calDataCopy;
        }

        public CalData calibrationData 
        { 
            get { return this.cal; }
            // The fit runs before the settings and the file are updated, so a fit that throws
            // leaves both unchanged.
            set {
                this.cal = value;
                this.calCurveFit();
                // need to persist any settings that we may want to reinstall later
                if (this.deviceInfoType.Equals("SPO2")) { Properties.Settings.Default.SpO2Selection = this.cal.calName; }
                else if (this.deviceInfoType.Equals("CO2")) { Properties.Settings.Default.CO2Selection = this.cal.calName; }
                else { Properties.Settings.Default.TemperatureSelection = this.cal.calName; }

                this.writeCalData();
            }
        }

        public List<String> customCalNames
        {
            // Custom names only; the default and the sentinel are left out.
            get { return this.calList.customCalNames; }
        }

        public List<String> allCalNames
        {
            // The live list, with the default and the sentinel included.
            get { return this.calList.calNames; }
        }

        public String devType { get { return this.deviceInfoType; } }

        public String selectedCal
        {
            // Name of the loaded calibration; setting it goes through selectCal, which reparses
            // and refits.
            get { return this.cal.calName; }
            set { this.selectCal(value); }
        }
    }
}
