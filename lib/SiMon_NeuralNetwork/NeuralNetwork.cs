/*
 * Small neural network stored in one flat weight array. ComputeOutputs and Train share Forward,
 * which writes hidden activations into a buffer from the caller so Train can reuse them for
 * gradients. Train updates per sample in a shuffled order each epoch: hidden deltas from the
 * current output weights, then output weights, then hidden weights. Both random generators use
 * seed 0, so initial weights and shuffle orders repeat on every run.
 */
using System;
using System.Linq;

namespace SiMon_NeuralNetwork
{
    /// <summary>
    /// Feed-forward network with one hidden layer (tanh) and linear outputs, trained by back-propagation
    /// (stochastic, with momentum). Weights and biases stand in one array: per hidden neuron its input weights
    /// then its bias, then per output neuron its hidden weights then its bias.
    /// </summary>
    public class NeuralNetwork
    {
        private readonly int _nIn, _nHid, _nOut;
        private readonly double[] _w;

        public NeuralNetwork(int numInput, int numHidden, int numOutput)
        {
            _nIn = numInput; _nHid = numHidden; _nOut = numOutput;
            // Each hidden neuron has numInput weights plus a bias, each output neuron numHidden
            // weights plus a bias; 3 inputs, 4 hidden, 2 outputs give 4*4 + 5*2 = 26 values.
            _w = new double[(numInput + 1) * numHidden + (numHidden + 1) * numOutput];
            var rnd = new Random(0);
            // Values lie within ±0.5/sqrt(numInput+1); for 3 inputs that is ±0.25.
            for (int i = 0; i < _w.Length; i++) _w[i] = (rnd.NextDouble() - 0.5) / Math.Sqrt(numInput + 1);
        }

        public int WeightCount => _w.Length;
        /// <summary>
        /// A copy, so changing the returned array does not alter the network.
        /// </summary>
        public double[] GetWeights() => (double[])_w.Clone();
        /// <summary>
        /// Copies exactly WeightCount values; the passed array must hold at least that many.
        /// </summary>
        public void SetWeights(double[] weights) => Array.Copy(weights, _w, _w.Length);

        public double[] ComputeOutputs(double[] x) => Forward(x, new double[_nHid]);

        private double[] Forward(double[] x, double[] h)
        {
            for (int j = 0; j < _nHid; j++)
            {
                // Start of hidden neuron j's block; its bias sits right after its _nIn input
                // weights.
                int a = j * (_nIn + 1);
                double s = _w[a + _nIn];
                for (int i = 0; i < _nIn; i++) s += _w[a + i] * x[i];
                h[j] = Math.Tanh(s);
            }
            var o = new double[_nOut];
            for (int k = 0; k < _nOut; k++)
            {
                // Output blocks follow all hidden blocks; with 3 inputs and 4 hidden, output 1
                // starts at 4*4 + 1*5 = 21 with its bias at 25.
                int a = _nHid * (_nIn + 1) + k * (_nHid + 1);
                double s = _w[a + _nHid];
                for (int j = 0; j < _nHid; j++) s += _w[a + j] * h[j];
                o[k] = s;
            }
            return o;
        }

        public void Train(double[][] inputs, double[][] targets, int epochs, double learnRate, double momentum)
        {
            var prev = new double[_w.Length];
            var h = new double[_nHid];
            var dH = new double[_nHid];
            var order = Enumerable.Range(0, inputs.Length).ToArray();
            var rnd = new Random(0);
            // Momentum update: the change is -learnRate times the gradient plus momentum times
            // this weight's previous change, then added to the weight.
            void Step(int idx, double grad) { prev[idx] = -learnRate * grad + momentum * prev[idx]; _w[idx] += prev[idx]; }

            for (int e = 0; e < epochs; e++)
            {
                // Shuffles in place, so each epoch starts from the previous epoch's order.
                rnd.Shuffle(order);
                foreach (int n in order)
                {
                    double[] x = inputs[n];
                    double[] o = Forward(x, h);
                    int b = _nHid * (_nIn + 1);
                    for (int j = 0; j < _nHid; j++)
                    {
                        double s = 0;
                        // The output error (o - t) is sent back through the output weights before
                        // this sample changes them.
                        for (int k = 0; k < _nOut; k++) s += (o[k] - targets[n][k]) * _w[b + k * (_nHid + 1) + j];
                        // 1 - tanh² is the derivative of tanh at the hidden neuron.
                        dH[j] = (1 - h[j] * h[j]) * s;
                    }
                    for (int k = 0; k < _nOut; k++)
                    {
                        double dO = o[k] - targets[n][k];
                        for (int j = 0; j < _nHid; j++) Step(b + k * (_nHid + 1) + j, dO * h[j]);
                        Step(b + k * (_nHid + 1) + _nHid, dO);
                    }
                    for (int j = 0; j < _nHid; j++)
                    {
                        for (int i = 0; i < _nIn; i++) Step(j * (_nIn + 1) + i, dH[j] * x[i]);
                        Step(j * (_nIn + 1) + _nIn, dH[j]);
                    }
                }
            }
        }
    }
}
