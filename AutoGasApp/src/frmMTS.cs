/*
 * Lets an operator send one stored gas-test result to an MQTT server over TLS with a client
 * certificate, tagged with a work-order number that the server offers for the same vehicle
 * registration. The constructor stores its inputs and starts SubscribeMTS, which connects,
 * subscribes to an inbound topic and only then shows the form modally; if the connection fails it
 * closes the form instead. MQTT_Message_Received fills the work-order list from incoming JSON,
 * handing each addition to the UI thread. Publish builds a JSON report for the test's procedure in
 * Create_WorkOrder_Response, sends it to the matching outbound topic and, on success, marks the
 * test as published in the gas database.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace AutoGasApp
{
    public partial class frmMTS : Form
    {
        /// <summary>
        /// Registration shown in the title label; incoming work orders are kept only when their
        /// vehicle vrm equals it exactly, and it is passed to the database update after a publish.
        /// </summary>
        private string rego;
        /// <summary>
        /// Indexed list from the caller: [0] is the broker host, [1] serves as both the MQTT client
        /// id and the report's siteNumber, and [5] and [4] build the topics "[5]/in/[4]"
        /// (subscribe) and "[5]/out/[4]" (publish). SubscribeMTS reads up to index 5, so the list
        /// needs at least six entries.
        /// </summary>
        private List<string> certificateProperties;

        /// <summary>
        /// This instance is replaced by the constructor argument, which may be null;
        /// Create_WorkOrder_Response checks for null before using it.
        /// </summary>
        private EmissionsDb.EmissionsDatabase emissionDb = new EmissionsDb.EmissionsDatabase();


        /// <summary>
        /// The test whose results are serialised; its TestStatus is set in memory after a
        /// successful publish.
        /// </summary>
        private AutoGasLib.GasTestType test;
        private GasLibVb.CGasDB gasDB;

        /// <summary>
        /// Created in the constructor. Connect, subscribe and publish all go through this one
        /// client, so the form's lifetime is the connection's lifetime.
        /// </summary>
        private MQTTnet.Client.IMqttClient mqttClient;

        /// <summary>
        /// The client certificate with its private key, as the MTS connection needs it. Mono's
        /// CopyWithPrivateKey returns the certificate without the key; a PKCS#12 of the
        /// certificate and the key carries both.
        /// </summary>
        public static System.Security.Cryptography.X509Certificates.X509Certificate2 CertificateWithKey(byte[] certificate, System.Security.Cryptography.RSA key)
        {
            // Builds an in-memory PKCS#12 store holding the RSA private key under one alias, with
            // the parsed certificate as that key's chain. The key must allow its private
            // parameters to be exported for the BouncyCastle conversion to work.
            var pfxStore = new Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().Build();
            pfxStore.SetKeyEntry("mts", new Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(Org.BouncyCastle.Security.DotNetUtilities.GetRsaKeyPair(key).Private), new[] { new Org.BouncyCastle.Pkcs.X509CertificateEntry(new Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(certificate)) });
            var pfx = new System.IO.MemoryStream();
            // The store is saved with a password equal to the alias. The X509Certificate2
            // constructor below must be given that same string, or it cannot open the bytes.
            pfxStore.Save(pfx, "mts".ToCharArray(), new Org.BouncyCastle.Security.SecureRandom());
            return new System.Security.Cryptography.X509Certificates.X509Certificate2(pfx.ToArray(), "mts");
        }

        /// <summary>
        /// Field initialisers run before the constructor body, so the factory already exists when
        /// the constructor calls CreateMqttClient.
        /// </summary>
        private MQTTnet.MqttFactory mqttFactory = new MQTTnet.MqttFactory();

        public frmMTS(string vrn, List<string> certProperties, System.Security.Cryptography.X509Certificates.X509Certificate2 cert, AutoGasLib.GasTestType testToPublish, EmissionsDb.EmissionsDatabase emissionsDatabase, GasLibVb.CGasDB gasDatabase)
        {
            // Controls must exist before lblVRN.Text is set below.
            InitializeComponent();

            lblVRN.Text = "Vehicle Registration: " + vrn;
            this.rego = vrn;
            this.certificateProperties = certProperties;


            this.test = testToPublish;
            this.emissionDb = emissionsDatabase;
            this.gasDB = gasDatabase;

            // A fresh client for each form; nothing is connected yet.
            this.mqttClient = this.mqttFactory.CreateMqttClient();


            // Fire-and-forget: the async void call returns to the constructor at its first await,
            // and the form shows itself later from inside SubscribeMTS. Callers therefore should
            // not call Show or ShowDialog themselves.
            SubscribeMTS(cert);
            
        }

        /// <summary>
        /// Either ends with ShowDialog (connected or not subscribed) or with Close and a message
        /// box (timeout or any exception). Both catch blocks return before ShowDialog, so the form
        /// is never shown modally after a failure.
        /// </summary>
        private async void SubscribeMTS(System.Security.Cryptography.X509Certificates.X509Certificate2 cert)
        {

                    //certificateProperties[0] is the server IP
                    //certificateProperties[1] is the TSN
            //the Certificate is already loaded via the cert argument


            MQTTnet.Client.MqttClientOptions mqttOptions;
                    



            // The outer catch receives any error other than cancellation, including an index error
            // on certificateProperties or a TLS or broker exception from ConnectAsync.
            try
            {
                // Plain TCP to the host in [0] on the library's default port, with TLS and the
                // single client certificate; client id comes from [1].
                mqttOptions = new MQTTnet.Client.MqttClientOptionsBuilder()
                .WithTcpServer(this.certificateProperties[0])
                .WithClientId(certificateProperties[1])
                .WithTlsOptions(
                     new MQTTnet.Client.MqttClientTlsOptionsBuilder().WithClientCertificates(new List<System.Security.Cryptography.X509Certificates.X509Certificate2> { cert })
                     .Build()
                )
                .Build();

                // One 30-second token covers both ConnectAsync and SubscribeAsync together, not
                // each separately. If connect takes 25 s, the subscribe has about 5 s left.
                try
                {
                    //Try to establish a connection to the Machine Test Server

                    //create a new Cancellation token source that can cancel after 30 seconds
                    using (CancellationTokenSource timeoutToken = new CancellationTokenSource(TimeSpan.FromSeconds(30)))
                    {
                        //assign MQTT Client Received Async function
                        mqttClient.ApplicationMessageReceivedAsync += MQTT_Message_Received;

                        //establish connection and wait for 30 seconds
                        MQTTnet.Client.MqttClientConnectResult mqttClientResult = await mqttClient.ConnectAsync(mqttOptions, timeoutToken.Token);
                        // The result code goes only to the console. A non-Success code skips the
                        // subscription but does not close the form, so it opens with an empty
                        // list.
                        Console.WriteLine(mqttClientResult.ResultCode);
                        if (mqttClientResult.ResultCode == MQTTnet.Client.MqttClientConnectResultCode.Success)
                        {
                            //subscribe to the work order flow channel, to receive work orders, the form continues execution until exited
                            MQTTnet.Client.MqttClientSubscribeOptions workOrderChannel;
                            // Subscribes to "[5]/in/[4]". For example, if [5] is "a" and [4] is
                            // "b", the topic is "a/in/b", and publishing later uses "a/out/b". The
                            // handler was attached before connecting, so messages sent right after
                            // this subscription are not missed.
                            workOrderChannel = this.mqttFactory.CreateSubscribeOptionsBuilder()
                            .WithTopicFilter(new MQTTnet.MqttTopicFilterBuilder().WithTopic(this.certificateProperties[5] + "/in/" + this.certificateProperties[4]).WithNoLocal(false).Build())
                            .Build();

                            await mqttClient.SubscribeAsync(workOrderChannel, timeoutToken.Token);
                        }

                    }

                
                }
                catch (OperationCanceledException)
                {
                        // Reached only when the 30-second token fires during connect or subscribe.
                        MessageBox.Show("Error: Timeout.\r\n\r\nCould not connect to the MTS server.", "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Close();
                    return;
                }
            }
            catch (Exception e1)
            {
                MessageBox.Show("Could not connect to the MTS server.", "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Console.WriteLine(e1);
                Close();
                return;
            }
    
                // Blocks this async method until the form closes, while the MQTT client keeps
                // delivering messages to the handler.
                ShowDialog();
        }

        /// <summary>
        /// Runs on the MQTT client's thread, not the UI thread, which is why the combo box is
        /// updated through Invoke. It returns a completed task because all of its work is
        /// synchronous.
        /// </summary>
        private Task MQTT_Message_Received(MQTTnet.Client.MqttApplicationMessageReceivedEventArgs e)
        {
            string workOrderPayload = string.Empty;
            // Turns each payload byte into the char with the same code point. For example, the
            // bytes 123 and 125 give "{}". Bytes above 127 become single Latin-1 characters rather
            // than UTF-8 sequences.
            for(int i = 0; i < e.ApplicationMessage.PayloadSegment.Count; i++)
            {
                workOrderPayload += (char)e.ApplicationMessage.PayloadSegment.Array[e.ApplicationMessage.PayloadSegment.Offset + i];
            }
            Console.WriteLine(workOrderPayload);

            // The payload must be a JSON object; parse errors are thrown back into the MQTT
            // client.
            Newtonsoft.Json.Linq.JObject workOrderData = Newtonsoft.Json.Linq.JObject.Parse(workOrderPayload);
            Newtonsoft.Json.Linq.JToken workOrderDataToken;
            // Both keys must be present; the out token is only a discard target, and the values
            // are read again with GetValue.
            if(workOrderData.TryGetValue("vehicle", out workOrderDataToken) && workOrderData.TryGetValue("workOrderState", out workOrderDataToken))
            {
                // The comparison ignores case, so "Complete" and "COMPLETE" are both skipped. For
                // example, state "Open" with vehicle {"vrm":"ABC123"} and testNumber "42" adds
                // "42" when rego is "ABC123".
                if (workOrderData.GetValue("workOrderState").ToString().ToLower() != "complete")
                {
                    Console.WriteLine(workOrderData.GetValue("vehicle"));
                    // The vehicle token is turned back into text and parsed again as its own
                    // object, so it must itself be a JSON object.
                    Newtonsoft.Json.Linq.JObject vehicleData = Newtonsoft.Json.Linq.JObject.Parse(workOrderData.GetValue("vehicle").ToString());
                    if (vehicleData.TryGetValue("vrm", out workOrderDataToken))
                    {
                        // Exact, case-sensitive match: "abc123" does not match a rego of "ABC123".
                        if(vehicleData.GetValue("vrm").ToString() == this.rego)
                        {
                            // True on the MQTT thread. Invoke blocks the thread until the UI
                            // thread has added the item.
                            if(cbWorkOrders.InvokeRequired)
                            {
                                cbWorkOrders.Invoke(new Action(delegate {cbWorkOrders.Items.Add(workOrderData.GetValue("testNumber").ToString());}));
                            }
                            else
                            {
                                cbWorkOrders.Items.Add(workOrderData.GetValue("testNumber").ToString());
                            }
                   
                        }
                        
                    }
                }


            }



            return Task.CompletedTask;
        }


        private async void btnPublish_Click(object sender, EventArgs e)
        {
            // DropDownList style allows only listed entries, so an index of -1 means no work order
            // has arrived or none was picked.
            if(cbWorkOrders.SelectedIndex < 0)
            {
                MessageBox.Show("Please select a work order to be able to publish data.\r\n\r\nIf no work orders are available, please ensure that a work order exists with the correct vehicle registration number, then try closing and reopening this window.", "No Work Order Selected", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // Builds the report once only to log it; the payload actually sent is built again
            // below from the same state.
            Console.WriteLine(Create_WorkOrder_Response());

            try
            {

                MQTTnet.MqttApplicationMessage appMessage;
                // The outbound topic mirrors the subscription, with "out" in place of "in". No QoS
                // is set, so the builder's default applies.
                appMessage = new MQTTnet.MqttApplicationMessageBuilder()
                        .WithTopic(this.certificateProperties[5] + "/out/" + this.certificateProperties[4])
                        .WithPayload(Create_WorkOrder_Response())
                        .Build();
                    //publish message async and display mesage box saying it was succesful or failed
                MQTTnet.Client.MqttClientPublishResult mqttPublishResult = await mqttClient.PublishAsync(appMessage);



                // On failure the form stays open and the user can press Publish again with the
                // same selection.
                if (mqttPublishResult.IsSuccess)
                {
                    MessageBox.Show("Test number " + cbWorkOrders.Text + " has been successfully published to the MTS", "Publish Successful", MessageBoxButtons.OK);
                    //set to published to MTS

                    AutoGasLib.GTTestStatus statusPublished = AutoGasLib.GTTestStatus.TEST_STATUS_PUBLISHED;

                    // Updates only the in-memory test. The record in the database is changed by
                    // the UpdateRecord call that follows.
                    test.TestStatus = statusPublished;
                    // Throws if TestNumber is not numeric. The catch below then writes the error
                    // to the console only, after the success message has already been shown.
                    int testNo = System.Convert.ToInt32(test.TestNumber);
                    string propertyChanged = "TEST_STATUS";
                    AutoGasLib.GasTestType testType = new AutoGasLib.GasTestType();
                    // The status change is sent with a new, empty GasTestType passed by ref. The
                    // record is identified by test number, property name and registration.
                    gasDB.UpdateRecord(ref testType, testNo, propertyChanged, this.rego, statusPublished);

                    // Closing ends ShowDialog in SubscribeMTS, which lets that method finish.
                    Close();
                }
                else
                {
                    MessageBox.Show("Test number " + cbWorkOrders.Text + " could not be published to the MTS. Please try again.", "Publish Failed", MessageBoxButtons.OK);
                }
            }
            catch (Exception exception)
            {
                // Any publish or database error is written only to the console, and the form stays
                // open.
                Console.WriteLine(exception);
            }

        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Returns the JSON report for the test's procedure, or an empty string when the procedure
        /// matches none of the five branches. Each branch fills a root object, serialises it and
        /// renames keys by plain text replacement so that every shape uses "emissionsTestResult" as
        /// its key.
        /// </summary>
        private string Create_WorkOrder_Response()
        {
            // Lookup tables indexed by position. Overall results use PASSED/FAILED, while
            // compression results use PASS/FAIL.
            string[] limit_Array = { "DEFAULT", "MANUFACTURER" };
            string[] pass_fail_not_meas = { "PASS", "FAIL", "NOT_MEASURED" };
            string[] pass_fail = { "PASS", "FAIL" };
            string[] pass_fail2 = { "PASSED", "FAILED" };
            string[] test_type = { "BET", "CAT", "NON_CAT", "FAST_PASS", "TURBO", "NON_TURBO" };
            string payload = string.Empty;

            //find stuff
            string makeString = this.test.Vehicle.make;
            string modelString = this.test.Vehicle.model;
            string seriesString = this.test.Vehicle.series;
            EmissionsDb.TestCondition testConditions = null;
            // Walks make → model → series. A miss at any level leaves testConditions null, which
            // later selects "DEFAULT" limits for catalyst and non-catalyst tests.
            if (emissionDb != null)
            {
                EmissionsDb.VehicleMake vehicleMake = emissionDb.findMake(makeString);
                if (vehicleMake != null)
                {
                    EmissionsDb.VehicleModel vehicleModel = emissionDb.findModel(vehicleMake, modelString);
                    if (vehicleModel != null)
                    {
                        EmissionsDb.VehicleSeries vehicleSeries = emissionDb.findSeries(vehicleModel, seriesString);
                        if (vehicleSeries != null)
                        {
                            testConditions = vehicleSeries.Conditions;
                        }
                    }
                }
            }

            // Basic emission test: limitsApplied is "DEFAULT" here whatever the lookup found.
            if (this.test.Procedure == AutoGasLib.GTProcedure.BasicEmissionTest)
            {
                PageReport.RootBET root = new PageReport.RootBET();
                PageReport.emissionsTestResult emissionsTest = new PageReport.emissionsTestResult();
                PageReport.sparkTestResult sparkTest = new PageReport.sparkTestResult();

                root.siteNumber = this.certificateProperties[1];
                root.testNumber = cbWorkOrders.Text;

                emissionsTest.vehicleFuelType = AutoGasLib.GasTypes.ToString(this.test.Vehicle.fuel).ToUpper();
                // 'T' and 'Z' are written as literal characters. The time is formatted as stored,
                // with no conversion to UTC.
                emissionsTest.startDateTime = this.test.TestDateTime.ToString(@"yyyy-MM-ddTHH:mm:ss.fffZ");
                emissionsTest.limitsApplied = limit_Array[0];
                // Any overall result other than PASS, including undetermined values, is reported
                // as FAILED.
                if (this.test.Results.Overall == AutoGasLib.GTResult.PASS)
                {
                    emissionsTest.overallTestResult = pass_fail2[0];
                }
                else
                {
                    emissionsTest.overallTestResult = pass_fail2[1];
                }

                sparkTest.testType = test_type[0];

                sparkTest.fastIdleMinRPMLimit = this.test.Limits.FastIdle.Rpm.MinLimit;
                sparkTest.fastIdleMaxRPMLimit = this.test.Limits.FastIdle.Rpm.MaxLimit;

                sparkTest.fastIdleMaxCOLimit = this.test.Limits.FastIdle.Co.MaxLimit;
                sparkTest.fastIdleCOValue = this.test.Meas.FastIdle1Data.Co;
                // Spark results are the library's result names upper-cased, not the pass_fail
                // tables.
                sparkTest.fastIdleCOTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.FastIdle.Co).ToUpper();

                sparkTest.fastIdleMaxHCLimit = this.test.Limits.FastIdle.Hc.MaxLimit;
                sparkTest.fastIdleHCValue = this.test.Meas.FastIdle1Data.Hc;
                sparkTest.fastIdleHCTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.FastIdle.Hc).ToUpper();

                sparkTest.fastIdleMinLambdaLimit = this.test.Limits.FastIdle.Lambda.MinLimit;
                sparkTest.fastIdleMaxLambdaLimit = this.test.Limits.FastIdle.Lambda.MaxLimit;
                sparkTest.fastIdleLambdaValue = this.test.Meas.FastIdle1Data.Lambda;
                sparkTest.fastIdleLambdaTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.FastIdle.Lambda).ToUpper();

                sparkTest.naturalIdleMinRPMLimit = this.test.Limits.Idle.Rpm.MinLimit;
                sparkTest.naturalIdleMaxRPMLimit = this.test.Limits.Idle.Rpm.MaxLimit;
                sparkTest.naturalIdleMaxCOLimit = this.test.Limits.Idle.Co.MaxLimit;
                sparkTest.naturalIdleCOValue = this.test.Meas.IdleData.Co;
                sparkTest.naturalIdleCOTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.Idle.Co).ToUpper();

                emissionsTest.sparkTestResult = sparkTest;

                root.emissionTestResult = emissionsTest;


                payload = Newtonsoft.Json.JsonConvert.SerializeObject(root);
                // Serialises the property as emissionTestResult and renames it to
                // emissionsTestResult. Because Replace works on the whole text, any value
                // containing that word changes too.
                payload = payload.Replace("emissionTestResult", "emissionsTestResult");
            }
            else if (this.test.Procedure == AutoGasLib.GTProcedure.Catalyst)
            {
                PageReport.RootCAT root = new PageReport.RootCAT();
                PageReport.emissionTestResultCAT emissionsTest = new PageReport.emissionTestResultCAT();
                PageReport.sparkTestResult sparkTest = new PageReport.sparkTestResult();

                root.siteNumber = this.certificateProperties[1];
                root.testNumber = cbWorkOrders.Text;

                emissionsTest.vehicleFuelType = AutoGasLib.GasTypes.ToString(this.test.Vehicle.fuel).ToUpper();
                emissionsTest.startDateTime = this.test.TestDateTime.ToString(@"yyyy-MM-ddTHH:mm:ss.fffZ");

                emissionsTest.engineTempMinLimit = this.test.OilTempLimit.MinLimit;

                // A defined temperature-check method gives NOT_MEASURED. Only when the method is
                // UNDEF is the oil reading checked: for example, 72 gives PASS and 59.9 gives
                // FAIL.
                if (this.test.TempCheckMethod != AutoGasLib.GTTempCheckType.UNDEF)
                {
                    emissionsTest.engineTempTestResult = pass_fail_not_meas[2];
                }
                else if (this.test.Meas.FastIdle1Data.Oil >= 60)
                {
                    emissionsTest.engineTempTestResult = pass_fail_not_meas[0];
                }
                else
                {
                    emissionsTest.engineTempTestResult = pass_fail_not_meas[1];
                }


                // Manufacturer limits are claimed only when make, model and series were all found
                // in the emissions database.
                if (testConditions != null)
                {
                    emissionsTest.limitsApplied = limit_Array[1];
                }
                else
                {
                    emissionsTest.limitsApplied = limit_Array[0];
                }

                if (this.test.Results.Overall == AutoGasLib.GTResult.PASS)
                {
                    emissionsTest.overallTestResult = pass_fail2[0];
                }
                else
                {
                    emissionsTest.overallTestResult = pass_fail2[1];
                }


                sparkTest.testType = test_type[1];

                sparkTest.fastIdleMinRPMLimit = this.test.Limits.FastIdle.Rpm.MinLimit;
                sparkTest.fastIdleMaxRPMLimit = this.test.Limits.FastIdle.Rpm.MaxLimit;

                sparkTest.fastIdleMaxCOLimit = this.test.Limits.FastIdle.Co.MaxLimit;
                sparkTest.fastIdleCOValue = this.test.Meas.FastIdle1Data.Co;
                sparkTest.fastIdleCOTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.FastIdle.Co).ToUpper();

                sparkTest.fastIdleMaxHCLimit = this.test.Limits.FastIdle.Hc.MaxLimit;
                sparkTest.fastIdleHCValue = this.test.Meas.FastIdle1Data.Hc;
                sparkTest.fastIdleHCTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.FastIdle.Hc).ToUpper();

                sparkTest.fastIdleMinLambdaLimit = this.test.Limits.FastIdle.Lambda.MinLimit;
                sparkTest.fastIdleMaxLambdaLimit = this.test.Limits.FastIdle.Lambda.MaxLimit;
                sparkTest.fastIdleLambdaValue = this.test.Meas.FastIdle1Data.Lambda;
                sparkTest.fastIdleLambdaTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.FastIdle.Lambda).ToUpper();

                sparkTest.naturalIdleMinRPMLimit = this.test.Limits.Idle.Rpm.MinLimit;
                sparkTest.naturalIdleMaxRPMLimit = this.test.Limits.Idle.Rpm.MaxLimit;
                sparkTest.naturalIdleMaxCOLimit = this.test.Limits.Idle.Co.MaxLimit;
                sparkTest.naturalIdleCOValue = this.test.Meas.IdleData.Co;
                sparkTest.naturalIdleCOTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.Idle.Co).ToUpper();

                emissionsTest.sparkTestResult = sparkTest;

                root.emissionTestResultCAT = emissionsTest;


                payload = Newtonsoft.Json.JsonConvert.SerializeObject(root);
                // The whole name is replaced, so no "CAT" suffix is left behind.
                payload = payload.Replace("emissionTestResultCAT", "emissionsTestResult");
            }
            else if (this.test.Procedure == AutoGasLib.GTProcedure.NonCatalyst)
            {
                PageReport.RootNonCAT root = new PageReport.RootNonCAT();
                PageReport.emissionTestResultNonCAT emissionsTest = new PageReport.emissionTestResultNonCAT();
                PageReport.sparkTestResultNonCAT sparkTest = new PageReport.sparkTestResultNonCAT();

                root.siteNumber = this.certificateProperties[1];
                root.testNumber = cbWorkOrders.Text;

                emissionsTest.vehicleFuelType = AutoGasLib.GasTypes.ToString(this.test.Vehicle.fuel).ToUpper();
                emissionsTest.startDateTime = this.test.TestDateTime.ToString(@"yyyy-MM-ddTHH:mm:ss.fffZ");

   
                if (testConditions != null)
                {
                    emissionsTest.limitsApplied = limit_Array[1];
                }
                else
                {
                    emissionsTest.limitsApplied = limit_Array[0];
                }

                if (this.test.Results.Overall == AutoGasLib.GTResult.PASS)
                {
                    emissionsTest.overallTestResult = pass_fail2[0];
                }
                else
                {
                    emissionsTest.overallTestResult = pass_fail2[1];
                }


                // The non-catalyst test reports only natural idle CO and HC, with no fast idle or
                // lambda values.
                sparkTest.testType = test_type[2];

                sparkTest.naturalIdleMaxCOLimit = this.test.Limits.Idle.Co.MaxLimit;
                sparkTest.naturalIdleCOValue = this.test.Meas.IdleData.Co;
                sparkTest.naturalIdleCOTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.Idle.Co).ToUpper();

                sparkTest.naturalIdleMaxHCLimit = this.test.Limits.Idle.Hc.MaxLimit;
                sparkTest.naturalIdleHCValue = this.test.Meas.IdleData.Hc;
                sparkTest.naturalIdleHCTestResult = AutoGasLib.GasTypes.ToString(this.test.Results.Idle.Hc).ToUpper();


                emissionsTest.sparkTestResultNonCAT = sparkTest;

                root.emissionTestResultNonCAT = emissionsTest;


                payload = Newtonsoft.Json.JsonConvert.SerializeObject(root);
                // The two renames do not overlap, so their order does not change the result.
                payload = payload.Replace("emissionTestResultNonCAT", "emissionsTestResult");
                payload = payload.Replace("sparkTestResultNonCAT", "sparkTestResult");
            }
            else if (this.test.Procedure == AutoGasLib.GTProcedure.SmokeFastPass)
            {
                PageReport.RootFastPass root = new PageReport.RootFastPass();
                PageReport.emissionTestResultFastPass emissionsTest = new PageReport.emissionTestResultFastPass();
                PageReport.compressionTestResultFastPass compressionTest = new PageReport.compressionTestResultFastPass();

                root.siteNumber = this.certificateProperties[1];
                root.testNumber = cbWorkOrders.Text;

                emissionsTest.vehicleFuelType = AutoGasLib.GasTypes.ToString(this.test.Vehicle.fuel).ToUpper();
                emissionsTest.startDateTime = this.test.TestDateTime.ToString(@"yyyy-MM-ddTHH:mm:ss.fffZ");


                // A positive plate smoke limit counts as manufacturer limits; zero or a negative
                // value means default.
                if (this.test.Vehicle.mfgPlateSmokeLimit > 0)
                {
                    emissionsTest.limitsApplied = limit_Array[1];
                }
                else
                {
                    emissionsTest.limitsApplied = limit_Array[0];
                }

                if (this.test.Results.Overall == AutoGasLib.GTResult.PASS)
                {
                    emissionsTest.overallTestResult = pass_fail2[0];
                }
                else
                {
                    emissionsTest.overallTestResult = pass_fail2[1];
                }


                compressionTest.testType = test_type[3];

                // Rounded to three decimals and then printed with exactly three, so 0.5 becomes
                // "0.500".
                compressionTest.opacityMaxLimit = Math.Round(this.test.Limits.FastIdle.Absorption.MaxLimit, 3).ToString("0.000");

                compressionTest.fas1Value = Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[0], 3).ToString("0.000");
                compressionTest.meanValue = Math.Round(this.test.Meas.SmokeAbsorption.MeanSmoke, 3).ToString("0.000");
                // Mean zero drift converted to absorption with the library's EOPL_215_UNFILTERED
                // setting, then rounded to three decimals.
                float zeroDriftValue = (float)Math.Round((float)AutoGasLib.Units.GetAbsorption(this.test.Meas.SmokeData.GetMeanZeroDrift().val, AutoGasLib.Units.EOPL_215_UNFILTERED),3);
                // Only the first smoke reading is corrected. For example, 0.512 minus a drift of
                // 0.034 gives 0.478; a drift of 0.600 gives a negative value, which is clamped to
                // 0 and printed as "0.000".
                float zeroCorrectedValue = (float)Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[0] - zeroDriftValue, 3);

                if (zeroCorrectedValue < 0.0)
                    zeroCorrectedValue = 0.0f;

                compressionTest.zeroDrift = zeroDriftValue.ToString("0.000");
                compressionTest.correctedValue = zeroCorrectedValue.ToString("0.000");


                // The compression result mirrors the overall result but uses PASS/FAIL rather than
                // PASSED/FAILED.
                if (this.test.Results.Overall == AutoGasLib.GTResult.PASS)
                {
                    compressionTest.testResult = pass_fail[0];
                }
                else
                {
                    compressionTest.testResult = pass_fail[1];
                }
               

                emissionsTest.compressionTestResultFastPass = compressionTest;

                root.emissionTestResultFastPass = emissionsTest;


                payload = Newtonsoft.Json.JsonConvert.SerializeObject(root);
                payload = payload.Replace("emissionTestResultFastPass", "emissionsTestResult");
                payload = payload.Replace("compressionTestResultFastPass", "compressionTestResult");
            }
            else if (this.test.Procedure == AutoGasLib.GTProcedure.SmokeTurbo || this.test.Procedure == AutoGasLib.GTProcedure.SmokeNonTurbo)
            {
                PageReport.RootTurbo root = new PageReport.RootTurbo();
                PageReport.emissionTestResultTurbo emissionsTest = new PageReport.emissionTestResultTurbo();
                PageReport.compressionTestResultTurbo compressionTest = new PageReport.compressionTestResultTurbo();

                root.siteNumber = this.certificateProperties[1];
                root.testNumber = cbWorkOrders.Text;

                emissionsTest.vehicleFuelType = AutoGasLib.GasTypes.ToString(this.test.Vehicle.fuel).ToUpper();
                emissionsTest.startDateTime = this.test.TestDateTime.ToString(@"yyyy-MM-ddTHH:mm:ss.fffZ");


                if (this.test.Vehicle.mfgPlateSmokeLimit > 0)
                {
                    emissionsTest.limitsApplied = limit_Array[1];
                }
                else
                {
                    emissionsTest.limitsApplied = limit_Array[0];
                }


                if (this.test.Results.Overall == AutoGasLib.GTResult.PASS)
                {
                    emissionsTest.overallTestResult = pass_fail2[0];
                }
                else
                {
                    emissionsTest.overallTestResult = pass_fail2[1];
                }

                // Turbo and non-turbo share one report shape; only testType tells them apart.
                if (this.test.Procedure == AutoGasLib.GTProcedure.SmokeTurbo)
                {
                    compressionTest.testType = test_type[4];
                }
                else
                {
                    compressionTest.testType = test_type[5];
                }

                compressionTest.opacityMaxLimit = this.test.Limits.FastIdle.Absorption.MaxLimit.ToString("0.000");

                // Reads six smoke readings, indexes 0 to 5, so SmokeItems must hold at least six.
                compressionTest.fas1Value = Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[0], 3).ToString("0.000");
                compressionTest.fas2Value = Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[1], 3).ToString("0.000");
                compressionTest.fas3Value = Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[2], 3).ToString("0.000");
                compressionTest.fas4Value = Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[3], 3).ToString("0.000");
                compressionTest.fas5Value = Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[4], 3).ToString("0.000");
                compressionTest.fas6Value = Math.Round(this.test.Meas.SmokeAbsorption.SmokeItems[5], 3).ToString("0.000");
                compressionTest.meanValue = Math.Round(this.test.Meas.SmokeAbsorption.MeanSmoke, 3).ToString("0.000");


                float zeroDriftValue = (float)Math.Round((float)AutoGasLib.Units.GetAbsorption(this.test.Meas.SmokeData.GetMeanZeroDrift().val, AutoGasLib.Units.EOPL_215_UNFILTERED), 3);
                // Here the mean is corrected rather than the first reading. For example, a mean of
                // 1.23456 rounds to 1.235; minus a drift of 0.012 gives 1.223. Negative results
                // are clamped to zero below.
                float zeroCorrectedValue = (float)Math.Round(this.test.Meas.SmokeAbsorption.MeanSmoke, 3) - zeroDriftValue;

                if (zeroCorrectedValue < 0.0)
                    zeroCorrectedValue = 0.0f;

                compressionTest.zeroDrift = zeroDriftValue.ToString("0.000");
                compressionTest.correctedValue = zeroCorrectedValue.ToString("0.000");

                if (this.test.Results.Overall == AutoGasLib.GTResult.PASS)
                {
                    compressionTest.testResult = pass_fail[0];
                }
                else
                {
                    compressionTest.testResult = pass_fail[1];
                }


                emissionsTest.compressionTestResultTurbo = compressionTest;

                root.emissionTestResultTurbo = emissionsTest;


                payload = Newtonsoft.Json.JsonConvert.SerializeObject(root);
                payload = payload.Replace("emissionTestResultTurbo", "emissionsTestResult");
                // Gives the same "emissionsTestResult" and "compressionTestResult" keys as the
                // fast-pass report.
                payload = payload.Replace("compressionTestResultTurbo", "compressionTestResult");
            }

            return payload;
        }
    }
}
