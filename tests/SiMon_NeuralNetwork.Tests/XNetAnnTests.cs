/*
 * Trains xNet_ANN on sixty rows of a date and two seeded random numbers, with 2a + b as the
 * target. It then checks one prediction, and that a net rebuilt from the stored weights and
 * standardisation values predicts the same.
 */
using System;
using System.Linq;
using SiMon_NeuralNetwork;
using Xunit;

public class XNetAnnTests
{
    [Fact]
    public void TrainedNetPredictsLinearFunctionAndRestoresFromStoredWeights()
    {
        var rnd = new Random(1);
        var rows = Enumerable.Range(0, 60).Select(i => new[] { new DateTime(2026, 1, 1).AddHours(i).ToString(), rnd.NextDouble().ToString(), rnd.NextDouble().ToString() }).ToArray();
        // InputNeuronTypes gives one type per column, split by |, matching the three values in
        // each row.
        var net = new xNet_ANN { Name = "n", HiddenNeuronsCount = 4, Epochs = 300, LearningRate = 0.01, Momentum = 0.5, DoStandardize = true, InputNeuronTypes = "date|numeric|numeric" };
        net.dkInputValues = rows;
        net.outputData = rows.Select(r => new[] { 2 * double.Parse(r[1]) + double.Parse(r[2]) }).ToArray();

        net.Train();

        var probe = new[] { new DateTime(2026, 1, 2, 5, 0, 0).ToString(), 0.5.ToString(), 0.3.ToString() };
        // The target for 0.5 and 0.3 is 2·0.5 + 0.3 = 1.3, and the range allows ±0.1.
        Assert.InRange(net.Predict(probe)[0], 1.2, 1.4);
        var restored = new xNet_ANN { HiddenNeuronsCount = 4, WeightsAndBiases = net.WeightsAndBiases, StandardMeans = net.StandardMeans, StandardDev = net.StandardDev, StandardDistinctValues = net.StandardDistinctValues };
        // Exact equality: with the same weights and standardisation, the rebuilt net must give the
        // identical value.
        Assert.Equal(net.Predict(probe)[0], restored.Predict(probe)[0]);
    }
}
