using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;

namespace AutoGasApp
{
    /// <summary>
    /// Takes a work order from the MTS for the next test. It connects and subscribes as frmMTS
    /// does (topic "[5]/in/[4]"; the client certificate is used as given, with its key), lists the open work orders that
    /// arrive, and hands the chosen one's vehicle to PageNewTest.ContinueWithMTSData with the
    /// limits the emissions database holds for its make, model and series.
    /// A work order is JSON as PageReport.Root describes it: "testNumber", "workOrderState"
    /// (anything but "complete" is open) and "vehicle", an object with "vrm", "vin",
    /// "vehicleClass" ("4" car, "7" light commercial), "fuelType" (petrol, lpg, cng, ...), "make",
    /// "model", and "series" for the emissions database. Missing vehicle fields are taken as empty.
    /// </summary>
    public class frmMTSVehicle : Form
    {
        private static readonly string[] VEHICLE_FIELDS = { "vrm", "vin", "vehicleClass", "fuelType", "make", "model", "series" };

        private List<string> certificateProperties;
        private EmissionsDb.EmissionsDatabase emissionDb;
        private PageNewTest page;
        private List<JObject> workOrders = new List<JObject>();

        private MQTTnet.Client.IMqttClient mqttClient;
        private MQTTnet.MqttFactory mqttFactory = new MQTTnet.MqttFactory();

        private Label lblWorkOrder = new Label();
        private ComboBox cbWorkOrders = new ComboBox();
        private Button btnContinue = new Button();
        private Button btnCancel = new Button();

        public frmMTSVehicle(List<string> certProperties, System.Security.Cryptography.X509Certificates.X509Certificate2 cert, EmissionsDb.EmissionsDatabase emissionsDatabase, PageNewTest newTestPage)
        {
            this.certificateProperties = certProperties;
            this.emissionDb = emissionsDatabase;
            this.page = newTestPage;

            Text = "MTS Work Orders";
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(278, 130);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            lblWorkOrder.SetBounds(12, 12, 254, 23);
            lblWorkOrder.Text = "Work Order";
            lblWorkOrder.TextAlign = ContentAlignment.MiddleCenter;
            cbWorkOrders.SetBounds(12, 40, 254, 24);
            cbWorkOrders.DropDownStyle = ComboBoxStyle.DropDownList;
            btnContinue.SetBounds(42, 86, 88, 27);
            btnContinue.Text = "Continue";
            btnCancel.SetBounds(137, 86, 88, 27);
            btnCancel.Text = "Cancel";
            Controls.AddRange(new Control[] { lblWorkOrder, cbWorkOrders, btnContinue, btnCancel });
            btnContinue.Click += btnContinue_Click;
            btnCancel.Click += btnCancel_Click;
            FormClosed += frmMTSVehicle_FormClosed;

            this.mqttClient = this.mqttFactory.CreateMqttClient();

            // Work orders can arrive before the form is shown; the handle lets them be passed to
            // the UI thread from the start.
            CreateHandle();

            // As in frmMTS: the connection completes after the constructor returns, and the form
            // then shows itself modally, or closes itself on error.
            SubscribeMTS(cert);
        }

        private async void SubscribeMTS(System.Security.Cryptography.X509Certificates.X509Certificate2 cert)
        {
            try
            {
                MQTTnet.Client.MqttClientOptions mqttOptions = new MQTTnet.Client.MqttClientOptionsBuilder()
                    .WithTcpServer(this.certificateProperties[0])
                    .WithClientId(certificateProperties[1])
                    .WithTlsOptions(
                         new MQTTnet.Client.MqttClientTlsOptionsBuilder().WithClientCertificates(new List<System.Security.Cryptography.X509Certificates.X509Certificate2> { cert })
                         .Build()
                    )
                    .Build();

                using (CancellationTokenSource timeoutToken = new CancellationTokenSource(TimeSpan.FromSeconds(30)))
                {
                    mqttClient.ApplicationMessageReceivedAsync += MQTT_Message_Received;

                    MQTTnet.Client.MqttClientConnectResult mqttClientResult = await mqttClient.ConnectAsync(mqttOptions, timeoutToken.Token);
                    if (mqttClientResult.ResultCode == MQTTnet.Client.MqttClientConnectResultCode.Success)
                    {
                        MQTTnet.Client.MqttClientSubscribeOptions workOrderChannel = this.mqttFactory.CreateSubscribeOptionsBuilder()
                            .WithTopicFilter(new MQTTnet.MqttTopicFilterBuilder().WithTopic(this.certificateProperties[5] + "/in/" + this.certificateProperties[4]).WithNoLocal(false).Build())
                            .Build();

                        await mqttClient.SubscribeAsync(workOrderChannel, timeoutToken.Token);
                    }
                }
            }
            catch (OperationCanceledException)
            {
                MessageBox.Show("Error: Timeout.\r\n\r\nCould not connect to the MTS server.", "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Close();
                return;
            }
            catch (Exception e1)
            {
                MessageBox.Show("Could not connect to the MTS server.", "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Console.WriteLine(e1);
                Close();
                return;
            }

            ShowDialog();
        }

        /// <summary>
        /// Runs on the MQTT client's thread. Each open work order with a vehicle is listed by its
        /// test number and registration.
        /// </summary>
        private Task MQTT_Message_Received(MQTTnet.Client.MqttApplicationMessageReceivedEventArgs e)
        {
            string workOrderPayload = string.Empty;
            for (int i = 0; i < e.ApplicationMessage.PayloadSegment.Count; i++)
            {
                workOrderPayload += (char)e.ApplicationMessage.PayloadSegment.Array[e.ApplicationMessage.PayloadSegment.Offset + i];
            }
            Console.WriteLine(workOrderPayload);

            try
            {
                JObject workOrderData = JObject.Parse(workOrderPayload);
                if (workOrderData["vehicle"] is JObject && workOrderData["workOrderState"] != null
                    && workOrderData["workOrderState"].ToString().ToLower() != "complete")
                {
                    string item = workOrderData["testNumber"] + "  " + workOrderData["vehicle"]["vrm"];
                    Invoke(new Action(delegate
                    {
                        workOrders.Add(workOrderData);
                        cbWorkOrders.Items.Add(item);
                    }));
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }
            return Task.CompletedTask;
        }

        /// <summary>
        /// Hands the chosen work order's vehicle to the new test page, in the order
        /// ContinueWithMTSData reads it, with the limits found for its make, model and series (or
        /// none when the emissions database lacks them).
        /// </summary>
        private void btnContinue_Click(object sender, EventArgs e)
        {
            if (cbWorkOrders.SelectedIndex < 0)
            {
                MessageBox.Show("Please select a work order.\r\n\r\nIf no work orders are available, please ensure that one exists for this test station, then try closing and reopening this window.", "No Work Order Selected", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            JObject vehicle = (JObject)workOrders[cbWorkOrders.SelectedIndex]["vehicle"];
            List<string> vehicleData = new List<string>();
            foreach (string field in VEHICLE_FIELDS)
            {
                vehicleData.Add(vehicle[field] == null ? string.Empty : vehicle[field].ToString());
            }

            EmissionsDb.TestCondition condition = null;
            if (emissionDb != null)
            {
                EmissionsDb.VehicleMake vehicleMake = emissionDb.findMake(vehicleData[4]);
                if (vehicleMake != null)
                {
                    EmissionsDb.VehicleModel vehicleModel = emissionDb.findModel(vehicleMake, vehicleData[5]);
                    if (vehicleModel != null)
                    {
                        EmissionsDb.VehicleSeries vehicleSeries = emissionDb.findSeries(vehicleModel, vehicleData[6]);
                        if (vehicleSeries != null)
                        {
                            condition = vehicleSeries.Conditions;
                        }
                    }
                }
            }

            Close();
            page.ContinueWithMTSData(vehicleData, condition);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Work orders that still arrive are no longer listed.
        /// </summary>
        private void frmMTSVehicle_FormClosed(object sender, FormClosedEventArgs e)
        {
            mqttClient.ApplicationMessageReceivedAsync -= MQTT_Message_Received;
        }
    }
}
