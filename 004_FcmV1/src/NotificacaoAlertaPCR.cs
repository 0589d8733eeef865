/*
 * Builds one alert and sends it to an FCM topic as two messages. Android gets a data-only message
 * on Topico, and iOS gets a visible notification on Topico plus "_IOS". Both carry the same
 * DadosAlertaPCR fields as strings and share the collapse group "type_a". Set the properties,
 * Dados above all, before calling Enviar, which sends through Sender.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading.Tasks;
using FirebaseAdmin.Messaging;
using Newtonsoft.Json;

namespace FcmV1
{
    public class NotificacaoAlertaPCR
    {
        public NotificacaoAlertaPCR(IFcmHelper helper)
        {
            Helper = helper;
        }
        public string Topico { get; set; }
        public string CorpoAndroid { get; set; }
        public string TituloAndroid { get; set; }
        public string CorpoIOS { get; set; }
        public string TituloIOS { get; set; }
        public DadosAlertaPCR Dados { get; set; }

        public IFcmHelper Helper { get; }

        /// <summary>
        /// Sends Android first, then iOS. If the Android send fails, the iOS send is never
        /// attempted. A null Dados throws while the message is being built, which is inside the
        /// try, so it also surfaces as FcmException. Sender already wraps its errors, so this catch
        /// wraps them again with the same message.
        /// </summary>
        public async Task Enviar()
        {
            try
            {
                await Sender.SendMessage(Helper, CriaMensagemAndroid());
                await Sender.SendMessage(Helper, CriaMensagemiOS());
            }
            catch (Exception ex)
            {
                throw new FcmException(ex.Message);
            }
        }

        /// <summary>
        /// There is no Notification block, so the title and body reach the Android app only inside
        /// the "Notification" data entry. TempoExpiraPCR is read as seconds: 300 gives a
        /// five-minute time to live. The shared CollapseKey "type_a" lets FCM replace a pending
        /// older alert with a newer one.
        /// </summary>
        private Message CriaMensagemAndroid()
        {
            return new Message
            {
                Data = CriaDataAndroid(),
                Topic = Topico,
                Android = new AndroidConfig
                {
                    Priority = Priority.High,
                    TimeToLive = TimeSpan.FromSeconds(Dados.TempoExpiraPCR),
                    CollapseKey = "type_a",   // Grupo de coalescência
                },
            };
        }

        /// <summary>
        /// apns-priority 10 asks APNs for immediate delivery, and the same "type_a" collapse id
        /// replaces older iOS alerts. MutableContent and ContentAvailable let a notification
        /// service extension change the alert and wake the app in the background.
        /// </summary>
        private Message CriaMensagemiOS()
        {
            return new Message
            {
                Apns = new ApnsConfig
                {
                    Headers = new Dictionary<string, string>
                    {
                        { "apns-priority", "10" },
                        { "apns-collapse-id", "type_a" },   // Grupo de coalescência
                    },
                    Aps = new Aps()
                    {
                        MutableContent = true,
                        ContentAvailable = true,
                    },
                },
                Data = CriaDataiOS(),
                Notification = new Notification
                {
                    Title = TituloIOS,
                    Body = CorpoIOS,
                },
                Topic = Topico + "_IOS",
            };
        }

        /// <summary>
        /// FCM data values must be strings. Under the invariant culture, Latitude -23.5 becomes
        /// "-23.5" whatever the server's locale. DataEnvio uses the round-trip "O" format, which
        /// keeps fractional seconds and the kind marker. The Notification entry is JSON keyed by
        /// property names, e.g. {"CorpoAndroid":"b","TituloAndroid":"t"}.
        /// </summary>
        private Dictionary<string, string> CriaDataAndroid()
        {
            return new Dictionary<string, string>
            {
                { "Tipo", Dados.Tipo.ToString() },
                { "DataEnvio", Dados.DataEnvio.ToString("O", CultureInfo.InvariantCulture) },
                { "Latitude", Dados.Latitude.ToString(CultureInfo.InvariantCulture) },
                { "Longitude", Dados.Longitude.ToString(CultureInfo.InvariantCulture) },
                { "Raio", Dados.Raio.ToString() },
                { "TempoExpiraPCR", Dados.TempoExpiraPCR.ToString() },
                { "TagBroker", Dados.TagBroker },
                { "CodPaciente", Dados.CodPaciente.ToString() },
                { "Notification", JsonConvert.SerializeObject(new { CorpoAndroid, TituloAndroid }) }
            };
        }

        /// <summary>
        /// Uses the same keys as the Android payload; only the Notification JSON differs, carrying
        /// CorpoIOS and TituloIOS. Keep both lists in step when adding fields.
        /// </summary>
        private Dictionary<string, string> CriaDataiOS()
        {
            return new Dictionary<string, string>
            {
                { "Tipo", Dados.Tipo.ToString() },
                { "DataEnvio", Dados.DataEnvio.ToString("O", CultureInfo.InvariantCulture) },
                { "Latitude", Dados.Latitude.ToString(CultureInfo.InvariantCulture) },
                { "Longitude", Dados.Longitude.ToString(CultureInfo.InvariantCulture) },
                { "Raio", Dados.Raio.ToString() },
                { "TempoExpiraPCR", Dados.TempoExpiraPCR.ToString() },
                { "TagBroker", Dados.TagBroker },
                { "CodPaciente", Dados.CodPaciente.ToString() },
                { "Notification", JsonConvert.SerializeObject(new { CorpoIOS, TituloIOS }) }
            };
        }

        /// <summary>
        /// Payload fields for one alert. Tipo defaults to 1, while the DadosDesregistroPCR payload
        /// defaults to 2.
        /// </summary>
        public class DadosAlertaPCR
        {
            public DateTime DataEnvio { get; set; }
            public double Latitude { get; set; }
            public double Longitude { get; set; }
            public int Raio { get; set; }
            public int TempoExpiraPCR { get; set; }
            public string TagBroker { get; set; }
            public int CodPaciente { get; set; }
            public int Tipo { get; set; } = 1;
        }
    }
}
