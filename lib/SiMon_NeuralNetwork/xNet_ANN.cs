using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.Json;

namespace SiMon_NeuralNetwork
{
    /// <summary>
    /// A data-point network as NeuralNetModule (GarroDor.Library) keeps it: configured from clsConfigNeuralNet,
    /// rows filled into dkInputValues (one string per input column; column 0 is the date) and outputData,
    /// Train() run inside TrainingBW; weights, standardisation data and column kinds kept as JSON strings for the DB.
    /// Column kinds (InputNeuronTypes, "|"-separated): numeric, date (hour, weekday, month), categorical (one-hot);
    /// a column without a known kind gets one from its values.
    /// </summary>
    public class xNet_ANN
    {
        public int ID { get; set; }
        public string Name { get; set; }
        public string InputNeuronNames { get; set; }
        public string InputNeuronTypes { get; set; }
        public int HiddenNeuronsCount { get; set; }
        public int Epochs { get; set; }
        public double LearningRate { get; set; }
        public double Momentum { get; set; }
        /// <summary>Share of the rows (first ones) used for training: 0..1 or 0..100; 0 = all.</summary>
        public double TrainPercent { get; set; }
        /// <summary>JSON array of all weights and biases (see NeuralNetwork).</summary>
        public string WeightsAndBiases { get; set; }
        /// <summary>JSON arrays: mean / deviation of each network input, then of each output.</summary>
        public string StandardMeans { get; set; }
        public string StandardDev { get; set; }
        /// <summary>JSON array per input column: its kind, for categorical columns followed by the distinct values.</summary>
        public string StandardDistinctValues { get; set; }
        public bool DoStandardize { get; set; }
        public BackgroundWorker TrainingBW { get; } = new BackgroundWorker();

        public string[][] dkInputValues;
        public double[][] outputData;

        public void Train()
        {
            double share = TrainPercent > 1 ? TrainPercent / 100 : TrainPercent;
            int n = share > 0 ? Math.Max(1, (int)Math.Round(dkInputValues.Length * share)) : dkInputValues.Length;
            var x = dkInputValues.Take(n).ToArray();
            var types = (InputNeuronTypes ?? "").Split('|');
            var cols = new string[x[0].Length][];
            for (int c = 0; c < cols.Length; c++)
            {
                var vals = x.Select(r => r[c]).ToArray();
                string t = c < types.Length ? types[c].Trim().ToLowerInvariant() : "";
                if (t != "numeric" && t != "date" && t != "categorical")
                    t = vals.All(v => double.TryParse(v, out _)) ? "numeric" : vals.All(v => DateTime.TryParse(v, out _)) ? "date" : "categorical";
                cols[c] = t == "categorical" ? vals.Distinct().Prepend(t).ToArray() : new[] { t };
            }
            var rows = x.Select((r, i) => Features(cols, r).Concat(outputData[i]).ToArray()).ToArray();
            int nIn = rows[0].Length - outputData[0].Length;
            var means = new double[rows[0].Length];
            var devs = Enumerable.Repeat(1.0, rows[0].Length).ToArray();
            if (DoStandardize)
                for (int k = 0; k < means.Length; k++)
                {
                    means[k] = rows.Average(r => r[k]);
                    double s = Math.Sqrt(rows.Average(r => (r[k] - means[k]) * (r[k] - means[k])));
                    devs[k] = s == 0 ? 1 : s;
                }
            var scaled = rows.Select(r => r.Select((v, k) => (v - means[k]) / devs[k]).ToArray()).ToArray();

            var net = new NeuralNetwork(nIn, HiddenNeuronsCount, rows[0].Length - nIn);
            var old = string.IsNullOrEmpty(WeightsAndBiases) ? null : JsonSerializer.Deserialize<double[]>(WeightsAndBiases);
            if (old != null && old.Length == net.WeightCount) net.SetWeights(old);
            net.Train(scaled.Select(r => r.Take(nIn).ToArray()).ToArray(), scaled.Select(r => r.Skip(nIn).ToArray()).ToArray(),
                      Epochs, LearningRate, Momentum);

            WeightsAndBiases = JsonSerializer.Serialize(net.GetWeights());
            StandardMeans = JsonSerializer.Serialize(means);
            StandardDev = JsonSerializer.Serialize(devs);
            StandardDistinctValues = JsonSerializer.Serialize(cols);
        }

        /// <summary>Outputs for one row laid out like a dkInputValues row, from the stored weights and standardisation data.</summary>
        public double[] Predict(string[] inputRow)
        {
            var means = JsonSerializer.Deserialize<double[]>(StandardMeans);
            var devs = JsonSerializer.Deserialize<double[]>(StandardDev);
            var f = Features(JsonSerializer.Deserialize<string[][]>(StandardDistinctValues), inputRow);
            var net = new NeuralNetwork(f.Length, HiddenNeuronsCount, means.Length - f.Length);
            net.SetWeights(JsonSerializer.Deserialize<double[]>(WeightsAndBiases));
            var o = net.ComputeOutputs(f.Select((v, k) => (v - means[k]) / devs[k]).ToArray());
            return o.Select((v, k) => v * devs[f.Length + k] + means[f.Length + k]).ToArray();
        }

        private static double[] Features(string[][] cols, string[] row)
        {
            var f = new List<double>();
            for (int c = 0; c < cols.Length; c++)
            {
                switch (cols[c][0])
                {
                    case "numeric": f.Add(double.Parse(row[c])); break;
                    case "date":
                        var d = DateTime.Parse(row[c]);
                        f.Add(d.Hour + d.Minute / 60.0); f.Add((int)d.DayOfWeek); f.Add(d.Month);
                        break;
                    default: f.AddRange(cols[c].Skip(1).Select(v => v == row[c] ? 1.0 : 0.0)); break;
                }
            }
            return f.ToArray();
        }
    }
}
