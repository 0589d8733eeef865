/*
 * Sends the DadosDesregistroPCR payload to one device token as two messages. Android gets a
 * data-only message that lives up to a day, and iOS gets a message with a visible notification.
 * Both use the map from CriaData: Tipo, FCMTopico, Instalacao and TagBroker, plus the iOS title
 * and body as JSON when both are set.
 */
using System.Threading.Tasks;
using FirebaseAdmin.Messaging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace FcmV1
{
    public class NotificacaoDesregistroPCR
    {
        public NotificacaoDesregistroPCR(IFcmHelper helper)
        {
            Helper = helper;
        }

        public string RegistrationId { get; set; }
        public string CorpoIOS { get; set; }
        public string TituloIOS { get; set; }
        public DadosDesregistroPCR Dados { get; set; }

        public IFcmHelper Helper { get; }

        /// <summary>
        /// Both messages go to the same RegistrationId, Android first, and a failure stops the iOS
        /// send. A null Dados throws inside the try while the message is built, so it comes out as
        /// FcmException.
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
        /// TimeToLive is fixed at 86400 seconds, one day, rather than taken from Dados. With no
        /// Notification block the app receives only the data entries. Collapse key "type_a" lets a
        /// newer pending message replace an older one.
        /// </summary>
        private Message CriaMensagemAndroid()
        {
            return new Message()
            {
                Data = CriaData(),
                Token = RegistrationId,
                Android = new AndroidConfig()
                {
                    Priority = Priority.High,
                    TimeToLive = TimeSpan.FromSeconds(86400),
                    CollapseKey = "type_a",   // Grupo de coalescência  
                },
            };
        }

        /// <summary>
        /// Uses the same APNs headers and Aps flags as the topic alert: priority 10 for immediate
        /// delivery, collapse id "type_a", and the mutable and background content flags. The
        /// visible title and body come from TituloIOS and CorpoIOS.
        /// </summary>
        private Message CriaMensagemiOS()
        {
            return new Message()
            {
                Apns = new ApnsConfig()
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
                Data = CriaData(),
                Token = RegistrationId,
                Notification = new Notification()
                {
                    Title = TituloIOS,
                    Body = CorpoIOS,
                },
            };
        }

        private Dictionary<string, string> CriaDataAndroid()
        {
            return new Dictionary<string, string>
            {
                { "Tipo", Dados.Tipo.ToString() },
                { "FCMTopico", Dados.FCMTopico },
                { "Instalacao", Dados.Instalacao },
                { "TagBroker", Dados.TagBroker },
            };
        }

        private Dictionary<string, string> CriaDataiOS()
        {
            return new Dictionary<string, string>
            {
                { "Tipo", Dados.Tipo.ToString() },
                { "FCMTopico", Dados.FCMTopico },
                { "Instalacao", Dados.Instalacao },
                { "TagBroker", Dados.TagBroker },
                { "Notification", JsonConvert.SerializeObject(new { CorpoIOS, TituloIOS }) },
            };
        }

        /// <summary>
        /// Builds the data map that both messages send. The Notification entry is added only when
        /// CorpoIOS and TituloIOS are both non-null. With TituloIOS null the map keeps its four
        /// keys; otherwise it gains JSON like {"CorpoIOS":"b","TituloIOS":"t"}, which the Android
        /// message then carries too.
        /// </summary>
        private Dictionary<string, string> CriaData()
        {
            var data = new Dictionary<string, string>
            {
                { "Tipo", Dados.Tipo.ToString() },
                { "FCMTopico", Dados.FCMTopico },
                { "Instalacao", Dados.Instalacao },
                { "TagBroker", Dados.TagBroker },
            };

            if (CorpoIOS != null && TituloIOS != null)
            {
                data.Add("Notification", JsonConvert.SerializeObject(new { CorpoIOS, TituloIOS }));
            }

            return data;
        }

        /// <summary>
        /// Payload fields. Tipo defaults to 2, against 1 in DadosAlertaPCR, so the two kinds can be
        /// told apart by the Tipo entry.
        /// </summary>
        public class DadosDesregistroPCR
        {
            public int Tipo { get; set; } = 2;
            public string FCMTopico { get; set; }
            public string Instalacao { get; set; }
            public string TagBroker { get; set; }
        }
    }
}
