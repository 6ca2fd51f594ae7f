// Stand-in for the Windows speech API COM library (SpeechLib: SpVoice, ISpeechObjectToken, GetVoices): no speech engine, so no voice tokens.
using System;
using System.Collections;
using System.Collections.Generic;

namespace SpeechLib
{
    public interface ISpeechObjectToken
    {
        string Id { get; }
        string GetDescription(int locale = 0);
    }

    public interface ISpeechObjectTokens : IEnumerable
    {
        int Count { get; }
        ISpeechObjectToken Item(int index);
    }

    internal class SpObjectTokens : ISpeechObjectTokens
    {
        private readonly List<ISpeechObjectToken> _tokens;
        public SpObjectTokens(List<ISpeechObjectToken> tokens) { _tokens = tokens; }
        public int Count { get { return _tokens.Count; } }
        public ISpeechObjectToken Item(int index) { return _tokens[index]; }
        public IEnumerator GetEnumerator() { return _tokens.GetEnumerator(); }
    }

    public class SpVoice
    {
        // The voices of the installed speech engines that fit the attributes; this machine has none.
        public ISpeechObjectTokens GetVoices(string requiredAttributes = "", string optionalAttributes = "")
        {
            return new SpObjectTokens(new List<ISpeechObjectToken>());
        }
    }
}
