namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Collections.Generic;

    internal class Type1FontMetrics
    {
        private string logID;
        private string childWindow;
        private string optionsMap;
        private string fontInitialized;
        private double currentHandler;
        private bool logToken;
        private string keywordsCount;
        private double[] valuesHandle;
        private double activeValues;
        private double activeQuery;
        private string handlerLength = "FontSpecific";
        private double versionInstance;
        private double firstLine;
        private double childTimer;
        private double valuesList;
        private double valuesPosition;
        private double nextOutput;
        private Dictionary<int, double> userDataEnabled;
        private double childKeywords;
        private double cancelCache;
        private int pathDisposed;
        private int messageCollection;

        internal Type1FontMetrics()
        {
            this.logID = "";
            this.childWindow = "";
            this.optionsMap = "";
            this.fontInitialized = "";
            this.currentHandler = 0;
            this.logToken = false;
            this.keywordsCount = "";
            this.valuesHandle = new double[] { -50, -200, 1000, 900 };
            this.activeValues = -100;
            this.activeQuery = 50;
            this.handlerLength = "FontSpecific";
            this.versionInstance = 700;
            this.firstLine = 480;
            this.childTimer = 800;
            this.valuesList = -200;
            this.valuesPosition = 0;
            this.nextOutput = 80;
            this.userDataEnabled = new Dictionary<int, double>();
        }

        internal string DisposeLine
        {
            get
            {
                return this.logID;
            }

            set
            {
                this.logID = value;
            }
        }

        internal string NavigateIcon
        {
            get
            {
                return this.childWindow;
            }

            set
            {
                this.childWindow = value;
            }
        }

        internal string DisableReference
        {
            get
            {
                return this.optionsMap;
            }

            set
            {
                this.optionsMap = value;
            }
        }

        internal string UnregisterDevice
        {
            get
            {
                return this.fontInitialized;
            }

            set
            {
                this.fontInitialized = value;
            }
        }

        internal double PrintConnection
        {
            get
            {
                return this.currentHandler;
            }

            set
            {
                this.currentHandler = value;
            }
        }

        internal bool CloneXmlFile
        {
            get
            {
                return this.logToken;
            }

            set
            {
                this.logToken = value;
            }
        }

        internal string AttachPane
        {
            get
            {
                return this.keywordsCount;
            }

            set
            {
                this.keywordsCount = value;
            }
        }

        internal double[] DisposeActivator
        {
            get
            {
                return this.valuesHandle;
            }

            set
            {
                this.valuesHandle = value;
            }
        }

        internal double ReduceStore
        {
            get
            {
                return this.activeValues;
            }

            set
            {
                this.activeValues = value;
            }
        }

        internal double FormatClient
        {
            get
            {
                return this.activeQuery;
            }

            set
            {
                this.activeQuery = value;
            }
        }

        internal string EditSelection
        {
            get
            {
                return this.handlerLength;
            }

            set
            {
                this.handlerLength = value;
            }
        }

        internal double PublishProcess
        {
            get
            {
                return this.versionInstance;
            }

            set
            {
                this.versionInstance = value;
            }
        }

        internal double OrderCommand
        {
            get
            {
                return this.firstLine;
            }

            set
            {
                this.firstLine = value;
            }
        }

        internal double DisableConfig
        {
            get
            {
                return this.childTimer;
            }

            set
            {
                this.childTimer = value;
            }
        }

        internal double ListImage
        {
            get
            {
                return this.valuesList;
            }

            set
            {
                this.valuesList = value;
            }
        }

        internal double ToggleReference
        {
            get
            {
                return this.valuesPosition;
            }

            set
            {
                this.valuesPosition = value;
            }
        }

        internal double UpdateTreeNode
        {
            get
            {
                return this.nextOutput;
            }

            set
            {
                this.nextOutput = value;
            }
        }

        internal Dictionary<int, double> ClearResource
        {
            get
            {
                return this.userDataEnabled;
            }
        }

        internal int CleanDevice
        {
            get
            {
                int result = 0;

                if (this.CloneXmlFile == true)
                {
                    result |= 1 << 0;
                }

                if ((this.EditSelection == "AdobeStandardEncoding") || (this.EditSelection == "StandardEncoding"))
                {
                    result |= 1 << 5;
                }
                else
                {
                    result |= 1 << 2;
                }

                if (this.PrintConnection < 0.0)
                {
                    result |= 1 << 6;
                }

                if ((this.DisposeLine.IndexOf("Caps") >= 0) || this.DisposeLine.EndsWith("SC"))
                {
                    result |= 1 << 17;
                }

                if (this.UnregisterDevice == "Bold")
                {
                    result |= 1 << 18;
                }

                return result;
            }
        }

        internal double ProcessStub
        {
            get
            {
                return this.childKeywords;
            }

            set
            {
                this.childKeywords = value;
            }
        }

        internal double AllocateMenuItem
        {
            get
            {
                return this.cancelCache;
            }

            set
            {
                this.cancelCache = value;
            }
        }

        internal int JoinSymbol
        {
            get
            {
                return this.pathDisposed;
            }

            set
            {
                this.pathDisposed = value;
            }
        }

        internal int ListConnection
        {
            get
            {
                return this.messageCollection;
            }

            set
            {
                this.messageCollection = value;
            }
        }
    }
}
