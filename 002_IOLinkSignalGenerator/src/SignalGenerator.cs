using NLog;
using System;
using System.Threading;
using System.Diagnostics;

namespace IOLink_SignalGenerator
{
    public class SignalGenerator
    {
        //
        //Data members
        //

        //instance of the NLog Logger
        private Logger Logger = LogManager.GetCurrentClassLogger();

        //instance of the TMG master driver
        private TMGMaster Master = new TMGMaster();

        //the private variable holding the signal shape
        private volatile SignalShape _OutputShape;

        //private variable holding the frequency value
        private double _Frequency;

        //private variable holding the period value
        private double _Period;

        //the last time a reconnect was attempted to the master
        private DateTime LastReconnectTime;

        //private bool for signalling pause or run of the main loop
        private volatile bool isRunning;

        //
        //public properties
        //

        /// <summary>
        /// the shape of the output signal
        /// </summary>
        public SignalShape OutputShape
        {
            get { return _OutputShape; }
            set { _OutputShape = value; }
        }

        /// <summary>
        /// min value for the output signal
        /// </summary>
        public double Minimum { get; set; }

        /// <summary>
        /// max value for the output signal
        /// </summary>
        public double Maximum { get; set; }

        /// <summary>
        /// frequency of the output signal
        /// </summary>
        public double Frequency
        {
            get { return _Frequency; }
            set
            {
                _Frequency = value;
                // A frequency of zero gives an infinite period rather than an exception; the
                // worker then always computes position 0.
                _Period = 1.0 / _Frequency;
            }
        }

        /// <summary>
        /// period of the output signal
        /// </summary>
        public double Period
        {
            get { return _Period; }
            set
            {
                // A period of zero gives an infinite frequency, and the worker's division by
                // Period then yields NaN or infinity.
                _Frequency = 1.0 / value;
                _Period = value;
            }
        }

        /// <summary>
        /// shows whether the generator is currently running or not
        /// </summary>
        public bool IsRunning
        {
            get { return isRunning; }
            private set { isRunning = value; }
        }

        /// <summary>
        /// shows if there is a connection to the USB Master device
        /// </summary>
        public bool IsMasterConnected
        {
            get
            {
                return Master.IsMasterConnected;
            }
        }

        /// <summary>
        /// shows if there is a connection to the IO-Link device
        /// </summary>
        public bool IsSlaveDeviceConnected
        {
            get
            {
                return Master.IsDeviceConnected;
            }
        }


        //
        //method implementations
        //

        /// <summary>
        /// init routine that needs to be called once at startup
        /// </summary>
        public void Initialize()
        {
            // A background thread, so its endless loop ends with the application.
            Thread myThread = new Thread(WorkerRoutine) { IsBackground = true };
            myThread.Start();
            // Resume is set after the thread starts, so the first loop passes may run paused and
            // send a zero, disabled output.
            Resume();
        }

        /// <summary>
        /// thread routine for calculating the current output value and updating the device
        /// </summary>
        private void WorkerRoutine()
        {
            Stopwatch watch = new Stopwatch();
            watch.Start();
            while (true)
            {
                // Elapsed time is never reset on pause or resume, so the waveform continues at the
                // phase it would have reached had it never paused.
                if (IsRunning)
                {
                    //if we are running, we update the next value and forward it to the device object
                    double value = watch.Elapsed.TotalSeconds / Period;
                    // Keeps only the fraction, so position stays in 0..1; 2.6 becomes 0.6.
                    double position = value - Math.Truncate(value);

                    //calculate the corresponding value for the desired output signal shape
                    double result = CalculateValue(position);

                    //update the device
                    DeviceUpdate(result, true);
                }
                else
                {
                    // Paused still goes through DeviceUpdate so the heartbeat and automatic
                    // reconnect keep running, with the control word cleared to 0.
                    DeviceUpdate(0.0, false);
                }

                //sleep for a while so we dont hog the cpu
                Thread.Sleep(1);
            }
        }

        /// <summary>
        /// performs an update on the device, taking care of connecting etc.
        /// </summary>
        /// <param name="value">new value to transmit</param>
        /// <param name="enabled">flag stating if the signal is ON or OFF</param>
        public void DeviceUpdate(double value, bool enabled)
        {
            // Control word 3 means enabled and 0 disabled; the reference is written into the same
            // output frame on the next heartbeat.
            if (Master.IsFunctional)
            {
                if (enabled)
                    Master.ControlWord = 3;
                else
                    Master.ControlWord = 0;
                Master.Reference = value;
                Master.HeartBeat();
            }
            else
            {
                // Reconnect attempts are limited to one per 5 seconds; LastReconnectTime starts at
                // DateTime.MinValue, so the first attempt is immediate.
                if (DateTime.Now > LastReconnectTime + TimeSpan.FromSeconds(5))
                {
                    Logger.Info("IO-Link device or master are not connected...trying to reconnect...");
                    LastReconnectTime = DateTime.Now;
                    // Reconnect can block this thread for over a second while the port settles,
                    // pausing output updates.
                    Master.Reconnect();
                }
            }
        }

        /// <summary>
        /// calculates the value for a specific position (point in the signal)
        /// uses the value of OutputShape to determine the shape of the signal
        /// </summary>
        /// <param name="position">a number between 0 ... 1 representing where the current point is in the period</param>
        /// <returns>value for the selected shape at the specified position</returns>
        public double CalculateValue(double position)
        {
            switch (OutputShape)
            {
                case SignalShape.Constant:
                    // Midpoint of the bounds, e.g. 0 and 10 give 5.
                    return (Minimum + Maximum) / 2.0;
                case SignalShape.Sinusoidal:
                    return CalcCosine(position);
                case SignalShape.SquareWave:
                    return CalcSquare(position);
                case SignalShape.TriangularWave:
                    return CalcTriangle(position);
            }
            // Any shape value not listed outputs 0 regardless of the bounds.
            return 0;
        }

        /// <summary>
        /// calculates a value at a specified position for a square wave
        /// </summary>
        /// <param name="position">the position in the period where the value is to be calculated</param>
        /// <returns>the value at the specified position</returns>
        public double CalcSquare(double position)
        {
            // First half of the period is high, second half low; exactly 0.5 is already low.
            if (position < 0.5)
                return Maximum;
            else
                return Minimum;
        }

        /// <summary>
        /// calculates a value at a specified position for a triangle wave
        /// </summary>
        /// <param name="position">the position in the period where the value is to be calculated</param>
        /// <returns>the value at the specified position</returns>
        public double CalcTriangle(double position)
        {
            if (position < 0.5)
            {
                // Rising half, e.g. bounds 0 and 10 at position 0.25 give 5, reaching Maximum at
                // 0.5.
                return Minimum + (Maximum - Minimum) *2 * position;
            }
            else
            {
                // Falling half, returning toward Minimum as position approaches 1, so the wave is
                // continuous across periods.
                return Maximum - (Maximum - Minimum) * 2 * (position - 0.5);
            }
        }

        /// <summary>
        /// calculates a value at a specified position for a sine/cosine wave
        /// </summary>
        /// <param name="position">the position in the period where the value is to be calculated</param>
        /// <returns>the value at the specified position</returns>
        public double CalcCosine(double position)
        {
            // Cosine starts at Maximum at position 0 and hits Minimum at 0.5; bounds 0 and 10 at
            // 0.25 give 5.
            return (Minimum + Maximum) / 2.0 + (Maximum - Minimum) / 2.0 * Math.Cos(2 * Math.PI * position);
        }

        /// <summary>
        /// stops execution
        /// </summary>
        public void Pause()
        {
            IsRunning = false;
        }

        /// <summary>
        /// starts execution
        /// </summary>
        public void Resume()
        {
            IsRunning = true;
        }
    }
}
